Imports System.Windows.Forms
Imports UCClient

' devOSC: the host's part (basOSC's branding and TempVars, frmConfig opened) done in-process.
Public Class DevOscTests

    ' The providers the control offers under a branding, as "Name=Id" (Branding Nothing when sPartner is Nothing).
    Private Shared Function Providers(sPartner As String) As String
        ' basOSC.Branding is shared, so each call replaces the branding that later tests see.
        devOSC.basOSC.Branding = If(sPartner Is Nothing, Nothing, New Integrator.Branding(New dbPacket("Branding", "PartnerId=" & sPartner)))
        Using c As New devOSC.ConfigControl
            ' SetValues(Nothing) fills the provider list with no stored values selected.
            c.SetValues(Nothing)
            Return String.Join(",", c.cmbProvider.Items.Cast(Of dbPacket).Select(Function(p) p("Name") & "=" & p.Id))
        End Using
    End Function

    <Fact>
    Public Sub ChosenProviderUserAndPasswordComeBackFromTheDialog()
        devOSC.basOSC.Branding = New Integrator.Branding(New dbPacket("Branding"))
        ' TempVars preselects a provider by its id; the list shows it by name.
        devOSC.basOSC.TempVars = New dbPacket("Packet", "Provider=Xing.OSCProvider,Username=anna,Password=old")
        Using f As New devOSC.frmConfig
            f.Show()
            Dim c = f.cConfig
            Assert.Equal("Xing", c.cmbProvider.Text)
            Assert.Equal("anna", c.txtUser.Text)
            ' Selecting index 0 and then index 2 changes the note text; the OK click keeps index
            ' 2.
            c.cmbProvider.SelectedIndex = 0
            Assert.Equal("Searching will include all network users.", c.lNote.Text)
            c.cmbProvider.SelectedIndex = 2
            Assert.Equal("Searching will only include friends.", c.lNote.Text)
            c.txtUser.Text = "bob"
            c.txtPassword.Text = "pw2"
            f.btnOK.PerformClick()
        End Using
        ' OK replaces TempVars with a new packet holding Caption, the chosen provider's id and
        ' type, and the typed user and password; the old values are gone.
        Assert.Equal("<Packet><Caption>OSC</Caption><Provider>LinkedInSocialConnector.LinkedInSocialProvider</Provider>" &
                     "<Type>LinkedIn</Type><Username>bob</Username><Password>pw2</Password></Packet>",
                     devOSC.basOSC.TempVars.XmlElement.OuterXml)
    End Sub

    <Fact>
    Public Sub BrandingDecidesTheProviders()
        Dim sLinkedIn = "LinkedIn=LinkedInSocialConnector.LinkedInSocialProvider"
        ' An empty partner id offers all five providers in this order; the other partner ids
        ' narrow or change the list.
        Assert.Equal("Facebook=OscAddin.FacebookProvider,MySpace=MySpace.OSC," & sLinkedIn &
                     ",Xing=Xing.OSCProvider,Windows Live=OscAddin.WindowsLiveProvider", Providers(""))
        Assert.Equal(sLinkedIn, Providers("telrirel"))
        Assert.DoesNotContain("LinkedIn", Providers(Nothing))
        Assert.DoesNotContain("LinkedIn", Providers("SELSALIO"))
    End Sub

    <Fact>
    Public Sub HashEmailInItsThreeModes()
        ' Each mode is checked against a fixed expected string; CRC32MD5 gives a number, an
        ' underscore and 32 hex digits.
        Assert.Equal("767e74eab7081c41e0b83630511139d130249666", devOSC.modSecurity.HashEmail("Foo@Example.com", "SHA1"))
        Assert.Equal("b48def645758b95537d4424c84d1a9ff", devOSC.modSecurity.HashEmail("Foo@Example.com", "MD5"))
        Assert.Equal("3421780262_25f9e794323b453885f5181f1b624d0b", devOSC.modSecurity.HashEmail("123456789", "CRC32MD5"))
    End Sub
End Class
