Imports System.Runtime.InteropServices

''' <summary>
''' A button that dials the Text of the control in its Tag, using the same WM_COPYDATA message,
''' without grid or ledger handling.
''' </summary>
Public Class btnDial
  Inherits Button

#Region "Declarations"

  Private Structure CopyData
    Dim dwData As IntPtr
    Dim cbData As Integer
    Dim lpData As IntPtr
  End Structure
  <DllImportAttribute("user32", EntryPoint:="GetWindowThreadProcessId", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
  Private Shared Function GetWindowThreadProcessId(ByVal hWnd As Integer, ByRef lpdwProcessId As Integer) As Integer
  End Function
  Private Declare Function FindWindow Lib "user32" Alias "FindWindowA" _
  (ByVal lpClassName As Integer, ByVal lpWindowName As String) As Integer
  <DllImportAttribute("user32", CharSet:=CharSet.Auto, SetLastError:=True)> _
  Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByRef lParam As CopyData) As Boolean
  End Function
  Const WM_COPYDATA As Int32 = &H4A

#End Region

#Region "New"

  Public Sub New()

    MyBase.New()

    Me.Size = New System.Drawing.Size(22, 22)
    Me.Text = ""
    Me.Image = My.Resources.Makecall16

  End Sub

#End Region

  Private Sub btnDial_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click
    On Error Resume Next
    'Send text e.g. Dial(12345)
    Dim sendPacket As CopyData
    Dim lHandle As Integer
    Dim sDATA As Integer
    ' Example: a Tag with text 12345 sends Dial(12345).
    Dim sSend = "Dial(" & Me.Tag.text & ")"
    Dim strText As String = "Phone Splash Screen"
    lHandle = FindWindow(Nothing, strText)
    If lHandle = 0 Then Exit Sub
    GetWindowThreadProcessId(lHandle, sDATA)
    If sDATA = 0 Then Exit Sub
    sendPacket.dwData = sDATA
    sendPacket.lpData = Marshal.StringToHGlobalAuto(sSend)
    ' Byte length without the terminating null.
    sendPacket.cbData = sSend.Length * Marshal.SystemDefaultCharSize
    SendMessage(lHandle, WM_COPYDATA, sDATA, sendPacket)
    ' Freed only after the synchronous send has returned, once the receiver is done with the data.
    Marshal.FreeHGlobal(sendPacket.lpData)
  End Sub

End Class
