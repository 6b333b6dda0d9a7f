''' <summary>A device event handed to another thread (Control.BeginInvoke).</summary>
Public Delegate Sub Delegate_DeviceEvent(ByVal Packet As dbPacket)
