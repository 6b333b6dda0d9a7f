''' <summary>
''' Does the host's part for devOSC's settings dialog: hands basOSC the branding (PartnerId from the first
''' argument, default none) and a translation, puts the saved account into TempVars, opens frmConfig and
''' prints what TempVars holds when it closes (changed by OK, kept by Cancel).
''' </summary>
Module Example
    Private Class Branding
        Implements UCClient.Interfaces.IBranding
        Public PartnerId As String
        Public ReadOnly Property Id As String Implements UCClient.Interfaces.IBranding.Id
            Get
                Return "Example"
            End Get
        End Property
        Public Function GetText(sName As String, Optional sDefault As String = "") As String Implements UCClient.Interfaces.IBranding.GetText
            Return If(sName = "PartnerId", PartnerId, sDefault)
        End Function
        Public Function GetInteger(sName As String, Optional iDefault As Integer = 0) As Integer Implements UCClient.Interfaces.IBranding.GetInteger
            Return iDefault
        End Function
        Public Function GetImage(sName As String) As System.Drawing.Image Implements UCClient.Interfaces.IBranding.GetImage
            Return Nothing
        End Function
        Public Function GetProperty(sName As String) As Object Implements UCClient.Interfaces.IBranding.GetProperty
            Return Nothing
        End Function
    End Class

    Sub Main(args As String())
        devOSC.basOSC.Branding = New Branding With {.PartnerId = If(args.Length > 0, args(0), "")}
        devOSC.basOSC.Translation = New Translation
        devOSC.basOSC.TempVars = New dbPacket("Packet", "Provider=Xing.OSCProvider,Username=anna@example.com,Password=secret")
        Using f As New devOSC.frmConfig
            f.ShowDialog()
        End Using
        Console.WriteLine(devOSC.basOSC.TempVars.XmlElement.OuterXml)
    End Sub
End Module
