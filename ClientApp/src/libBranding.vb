Imports System.IO

''' <summary>
''' A brand: the texts, sizes and pictures the program and its accounts show, read from the
''' settings' Branding section (a picture is the name of an image file in the program's folder).
''' </summary>
Public Class Branding
    Implements UCClient.Interfaces.IBranding

    Private ReadOnly m_Values As dbPacket

    Public Sub New(xValues As dbPacket)
        m_Values = xValues
    End Sub

    Public ReadOnly Property Id As String Implements UCClient.Interfaces.IBranding.Id
        Get
            ' A section without an Id reports BRANDNONE.
            Return m_Values.Value("Id", "BRANDNONE")
        End Get
    End Property

    Public Function GetText(sName As String, Optional sDefault As String = "") As String Implements UCClient.Interfaces.IBranding.GetText
        Return m_Values.Value(sName, sDefault)
    End Function

    Public Function GetInteger(sName As String, Optional iDefault As Integer = 0) As Integer Implements UCClient.Interfaces.IBranding.GetInteger
        ' Val reads the leading number: "12px" gives 12 and text without digits gives 0. A missing
        ' setting gives iDefault.
        Return CInt(Val(m_Values.Value(sName, iDefault)))
    End Function

    Public Function GetImage(sName As String) As Image Implements UCClient.Interfaces.IBranding.GetImage
        Dim sFile As String = m_Values.Value(sName)
        ' A picture with no name gives Nothing rather than an error.
        If Len(sFile) = 0 Then Return Nothing
        ' The name is taken relative to the program's folder.
        sFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, sFile)
        ' A named but absent file also gives Nothing.
        If Not File.Exists(sFile) Then Return Nothing
        ' Image.FromFile keeps the file open for as long as the image lives.
        Return Image.FromFile(sFile)
    End Function

    Public Function GetProperty(sName As String) As Object Implements UCClient.Interfaces.IBranding.GetProperty
        ' The setting's text is returned as it is, without conversion.
        Return m_Values.Value(sName)
    End Function
End Class

Module libBranding
    ''' <summary>
    ''' This starts as an empty Branding section, so the helpers below answer their defaults until
    ''' ClientApp.Start replaces gBranding with the settings' section.
    ''' </summary>
    Public gBranding As New Branding(New dbPacket("Branding"))

    Public Function GetBrandingText(sName As String, Optional sDefault As String = "") As String
        Return gBranding.GetText(sName, sDefault)
    End Function

    Public Function GetBrandingInteger(sName As String, Optional iDefault As Integer = 0) As Integer
        Return gBranding.GetInteger(sName, iDefault)
    End Function

    Public Function GetBrandingImage(sName As String) As Image
        Return gBranding.GetImage(sName)
    End Function
End Module
