Namespace Interfaces

    ''' <summary>A PBX driver that a device account (devEquipment) loads and drives.</summary>
    Public Interface IEquipment
        Inherits IComponent
        ''' <summary>
        ''' The driver reports through EquipmentEvent as a packet, while each call below answers
        ''' with a dbResult.
        ''' </summary>
        Event EquipmentEvent(Packet As dbPacket)
        Function Initialize(Config As dbPacket) As dbResult
        Function Connect() As dbResult
        Function Disconnect() As dbResult
        Function GetDirectory() As dbResult
        Function Configure(Device As dbPacket) As dbResult
        ''' <summary>
        ''' FeatureCommand, AgentCommand and ConnectionCommand take their whole request as one
        ''' packet, unlike the matching IDevice methods, which take separate arguments.
        ''' </summary>
        Function FeatureCommand(Filter As dbPacket) As dbResult
        Function AgentCommand(Command As dbPacket) As dbResult
        Function ConnectionCommand(Command As dbPacket) As dbResult
        ''' <summary>
        ''' sOptions is optional for Monitor but required for Unmonitor, so every Unmonitor call
        ''' must pass it, even as "".
        ''' </summary>
        Function Monitor(sDevice As String, sType As String, Optional sOptions As String = "") As dbResult
        Function Unmonitor(sDevice As String, sOptions As String) As dbResult
        Function Snapshot(sDevice As String) As dbResult
    End Interface

    ''' <summary>The program's branding (texts, numbers, images) handed to the accounts.</summary>
    Public Interface IBranding
        ReadOnly Property Id As String
        ''' <summary>
        ''' GetText and GetInteger take a fallback named by the caller; GetImage and GetProperty
        ''' take none.
        ''' </summary>
        Function GetText(sName As String, Optional sDefault As String = "") As String
        Function GetInteger(sName As String, Optional iDefault As Integer = 0) As Integer
        Function GetImage(sName As String) As System.Drawing.Image
        Function GetProperty(sName As String) As Object
    End Interface

End Namespace
