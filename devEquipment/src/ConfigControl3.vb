' Shows an equipment device's settings panel, where the user picks a country and an area from a
' SQLite file in the application folder and the choice is stored in a dbPacket. SetValues must run
' first, with m_Device already set: it stores the packet, opens the database through InitLocation,
' fills the countries and restores saved selections. A country change posts a deferred refill of
' the area list, which reuses that open connection. GetValues writes the controls back into the
' same packet, and QT at the end turns keys into display text.
Imports Mono.Data.Sqlite
Imports UCClient.dbPacket
Imports System.Windows.Forms
Imports UCClient
Public Class ConfigControl3

    ''' <summary>
    ''' Combo box item whose ToString is the shown text, such as "A1 - North" for Code "A1" and Name
    ''' "North", or just "North" when Code is empty.
    ''' </summary>
    Public Class clsLocation
        Public Id As Integer
        Public Code As String
        Public Name As String
        Public Prefix As String
        Public Overrides Function ToString() As String
            Return Code & IIf(Len(Code) > 0, " - ", "") & Name
        End Function
    End Class
    Public m_Device As Device
    Private m_Config As New dbPacket

    Private gLocPath As String

    ''' <summary>
    ''' Replaced by a new connection in InitLocation, so this first instance is never opened.
    ''' </summary>
    Private gLocConn As SqliteConnection = New SqliteConnection

    ''' <summary>
    ''' Checked after every tenth area row, and ends the area load early when True.
    ''' </summary>
    Private m_Quit As Boolean = False

    Public Function GetValues() As dbPacket

        ' On normal entry GoTo Out_ skips the handler. On an error DealError reports it, then
        ' Resume Next continues with the statement after the one that failed.
        On Error GoTo Err_
        GoTo Out_
Err_:
        DealError(Err.Description + " @ devEquipment.ConfigControl_GetValues")
        Resume Next
Out_:
        Dim sOrder As String = UCase(m_Config.Value("Equipment"))


        m_Config = m_Config

        m_Config.Value("Device", True) = Trim(txtDevice.Text)

        ' Overwritten with this value whatever the packet held before.
        m_Config.Value("Equipment") = "equDemo"

        If Not locCountry.SelectedItem Is Nothing Then
            m_Config.Value("LocationCountryId", True) = locCountry.SelectedItem.Id
            ' Keeps the text up to the first space, and the appended space makes InStr succeed
            ' when there is none: "A1 - North" gives "A1", and "North" gives "North".
            m_Config.Value("LocationCountry", True) = Mid(locCountry.Text, 1, InStr(locCountry.Text & " ", " ") - 1)
        End If

        If Not locArea.SelectedItem Is Nothing Then
            m_Config.Value("LocationAreaId", True) = locArea.SelectedItem.Id
            m_Config.Value("LocationArea", True) = Mid(locArea.Text, 1, InStr(locArea.Text & " ", " ") - 1)
        End If
        ' Written even with no area selected, taking whatever text the combo shows, such as a
        ' restored earlier text.
        m_Config.Value("Location", True) = Mid(locArea.Text, 1, InStr(locArea.Text & " ", " ") - 1)

        GetValues = m_Config

    End Function

    Public Sub SetValues(ByVal _Config As dbPacket)

        On Error GoTo Err_
        GoTo Out_
Err_:
        DealError(Err.Description + " @ devEquipment.ConfigControl_SetValues")
        Resume Next
Out_:
        m_Config = _Config
        ' A Nothing packet becomes an empty one, so later Value reads have a packet to read from.
        If m_Config Is Nothing Then m_Config = New dbPacket

        ELabel.Text = m_Device.QT("E&xtension:", True, "", "")

        txtDevice.Text = m_Config.Value("Device")


        InitLocation()
        Dim sSelId As String
        sSelId = m_Config.Value("LocationCountryId")
        If Len(sSelId) > 0 Then SetComboId(locCountry, sSelId)
        ' Falls back to id "221" when no country id was saved or the saved one is not in the list.
        If locCountry.SelectedIndex = -1 Then SetComboId(locCountry, "221")

        sSelId = m_Config.Value("LocationAreaId")
        ' The area list may still be empty here because its refill is posted, so
        ' locCountry_SelectedValueChanged2 applies this id again after loading.
        If Len(sSelId) > 0 Then SetComboId(locArea, sSelId)

    End Sub

    Private Sub locCountry_SelectedValueChanged(sender As Object, e As EventArgs) Handles locCountry.SelectedValueChanged

        On Error GoTo Err_
        GoTo Out_
Err_:
        DealError(Err.Description + "  @  locCountry_SelectedValueChanged")
        Resume Next
Out_:
        ' Posts the refill to the form's message queue so it runs after this selection event has
        ' finished.
        BeginInvoke(
  New Delegate_locCountry_SelectedValueChanged2(AddressOf locCountry_SelectedValueChanged2))
    End Sub

    Public Delegate Sub Delegate_locCountry_SelectedValueChanged2()
    Public Sub locCountry_SelectedValueChanged2()

        On Error GoTo Err_
        GoTo Out_
Err_:
        DealError(Err.Description + "  @  locCountry_SelectedValueChanged2")
        Resume Next
Out_:
        Dim oCountry As clsLocation = New clsLocation
        oCountry = locCountry.SelectedItem
        Dim cmd As New SqliteCommand("SELECT Area.* FROM Area inner join Country on Area.CountryId=Country.Id where Country.Id=? and not NonGeographic order by Area.Name", gLocConn)
        cmd.Parameters.AddWithValue("@CountryId", oCountry.Id)
        Dim Reader As SqliteDataReader = cmd.ExecuteReader
        If Reader Is Nothing Then Return
        ' Both combos stay disabled while DoEvents below lets other messages run during the load.
        locArea.Enabled = False
        locCountry.Enabled = False
        Dim sPrevArea As String
        sPrevArea = locArea.Text
        locArea.Text = "..."

        locArea.Text = m_Device.QT("Please wait", False, "", "") & "..." '"Please wait..." 
        locArea.Items.Clear()
        Dim lRow As Integer = 0
        While Reader.Read
            Dim loc As New clsLocation
            loc.Id = Reader("Id")
            ' Swaps the country code at the start of the area code for the country prefix: Code
            ' "44", Prefix "0" and area code "44161" give "0161".
            loc.Code = oCountry.Prefix & Mid(Reader("Code"), Len(oCountry.Code) + 1)
            loc.Name = QT("Location:" & Reader("Name"))
            locArea.Items.Add(loc)
            lRow += 1
            If lRow Mod 10 = 0 Then
                If m_Quit Then
                    Exit While
                End If
                Application.DoEvents()
            End If
        End While
        Reader.Close()
        locCountry.Enabled = True
        locArea.Enabled = True
        Dim sSelId As String
        sSelId = m_Config.Value("LocationAreaId")
        If Len(sSelId) > 0 Then SetComboId(locArea, sSelId)

        ' If the saved area id was not found, the text shown before loading is put back.
        If Not locArea.SelectedItem Is Nothing Then
        Else
            locArea.Text = sPrevArea
        End If
        If locArea.Items.Count > 0 AndAlso locArea.SelectedIndex = -1 Then
            locArea.SelectedIndex = 0
        End If

        ' The area combo and its label are shown only when there is more than one area to choose.
        If locArea.Items.Count > 1 Then
            locArea.Visible = True
            lLocArea.Visible = True
        Else
            locArea.Visible = False
            lLocArea.Visible = False
        End If
    End Sub

    Sub InitLocation()
        On Error GoTo Err_
        GoTo Out_
Err_:
        DealError(Err.Description + "  @  InitLocation")
        Resume Next
Out_:
        gLocPath = My.Application.Info.DirectoryPath & "\"
        gLocConn = New SqliteConnection
        If Environment.Is64BitProcess Then
            ' FailIfMissing makes Open fail when Areas.lib is absent instead of creating an empty
            ' database.
            gLocConn.ConnectionString = "Data Source=" & gLocPath & "Areas.lib" & ";FailIfMissing=True"
        Else
            gLocConn.ConnectionString = "Data Source=" & gLocPath & "Areas.lib" & ";FailIfMissing=True"
        End If
        gLocConn.Open()
        Dim cmd As New SqliteCommand("SELECT * FROM Country order by name", gLocConn)
        Dim Reader As SqliteDataReader = cmd.ExecuteReader
        If Reader Is Nothing Then Return
        While Reader.Read
            Dim loc As New clsLocation
            loc.Id = Reader("Id")
            loc.Name = QT("Location:" & Reader("Name"))

            loc.Code = Reader("Code") & ""
            ' Prefix takes the StdAccess value unless it is "1", in which case it is empty.
            loc.Prefix = IIf(Reader("StdAccess") & "" <> "1", Reader("StdAccess") & "", "")

            locCountry.Items.Add((loc))
        End While
        Reader.Close()
    End Sub

End Class


Module devEquipmentGlobal
    ''' <summary>
    ''' Translates through m_Translate when one is set, then removes a 9-character "Location:" or
    ''' "TimeZone:" prefix: untranslated "Location:Paris" returns "Paris".
    ''' </summary>
    Friend Function QT(ByVal sText As String, Optional ByVal bAccelerator As Boolean = False, Optional ByVal sP1 As String = "", Optional ByVal sP2 As String = "") As String
        On Error GoTo Err_
        GoTo Out_
Err_:
        DealError(Err.Description + "  @  basDevice.QT")
        Resume Next
Out_:

        If Not m_Translate Is Nothing Then sText = m_Translate.Translate(sText, bAccelerator, sP1, sP2)
        If Left(sText, 9) = "Location:" Then sText = Mid(sText, 10)
        If Left(sText, 9) = "TimeZone:" Then sText = Mid(sText, 10)
        Return sText

    End Function
    Public gCurrPath As String = My.Application.Info.DirectoryPath & "\"
    Friend gAdUser As New dbPacket
    ''' <summary>
    ''' Stays Nothing until set elsewhere, and QT then only strips the prefixes.
    ''' </summary>
    Friend m_Translate As Translation = Nothing
End Module
