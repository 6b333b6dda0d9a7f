' Stands in for the host program that starts the Integrator with -id=<id> and talks to it (not ours, not to be
' had here). On Mono named wait handles are seen only inside one process, so the Integrator runs inside this
' process: this host creates the keep-alive handle T-<id> that the Integrator watches, runs Integrator.exe (in an
' application domain of its own, as remoting wants the two ends apart), and
' calls its Contacts object over the IPC channel ipc://C-<id>. Each line read from the input is one call
' ("Name arg|arg|..."), its result is written out; "Close" drops T-<id>, and the Integrator then quits.
Imports System.Runtime.Remoting.Channels
Imports System.Threading

Module IntegratorHost

    Sub Main(args() As String)
        Dim sId As String = Mid(Command(), InStr(Command() & "-id=", "-id=") + 4)
        sId = Trim(Left(sId, InStr(sId & " ", " ") - 1))
        Dim hKeepAlive As New EventWaitHandle(False, EventResetMode.ManualReset, "T-" & sId)

        Dim tApp As New Thread(Sub() AppDomain.CreateDomain("Integrator").ExecuteAssembly(GetType(Integrator.Contacts).Assembly.Location, args))
        tApp.SetApartmentState(ApartmentState.STA)
        tApp.Start()

        ChannelServices.RegisterChannel(New Ipc.IpcClientChannel, False)
        Dim oContacts As Object = Nothing
        For i As Integer = 1 To 60
            Thread.Sleep(500)
            Try
                oContacts = Activator.CreateInstance(GetType(Integrator.Contacts), Nothing, {New Runtime.Remoting.Activation.UrlAttribute("ipc://C-" & sId)})
                Exit For
            Catch ex As Exception
                If i = 60 Then Throw
            End Try
        Next
        Console.WriteLine("Connected to ipc://C-" & sId)

        Dim sLine As String = Console.ReadLine()
        Do While sLine IsNot Nothing
            Dim sName As String = Trim(Left(sLine, InStr(sLine & " ", " ") - 1))
            If sName = "Close" Then
                hKeepAlive.Close()
            ElseIf Len(sName) > 0 Then
                Dim oArgs() As Object = Split(Mid(sLine, Len(sName) + 2), "|")
                If Len(Mid(sLine, Len(sName) + 2)) = 0 Then oArgs = {}
                Try
                    Console.WriteLine(sName & ": " & CStr(CallByName(oContacts, sName, CallType.Method, oArgs)))
                Catch ex As Exception
                    Console.WriteLine(sName & ": " & ex.Message)
                End Try
            End If
            sLine = Console.ReadLine()
        Loop
    End Sub

End Module
