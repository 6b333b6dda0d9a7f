''' <summary>
''' Resolves dialled or caller-ID numbers against the SQLite Areas.lib database into location
''' packets that hold country, area, validity, formatted display text and time zone. The connection
''' in gLocConn is opened lazily by InitializeLocation on first use. AddLocation loads the caller's
''' home location once per LocationId and keeps it in gLocations. GetLocation starts from that home
''' location, normalises the number's prefixes, and finds the matching row with GetLocationRes
''' (longest area-code prefix, then country code) or GetSpecialRes before filling the format
''' template. GetLocationRes and GetSpecialRes return SqliteDataReaders already positioned on their
''' row, and the calling code must close them.
''' </summary>
Module Areas

#Region " Area Codes "

  '-- Connection to Locations database (Areas.lib)
  Public gLocConn As Mono.Data.Sqlite.SqliteConnection = Nothing

  '-- <Locations>
  Public gLocations As New UCClient.dbPacket

  '   <Loc12345>                          (the key is always the same as your phone LocationId)
  '      <Area>                           (copy of Area.lib - Area table, cloned, so even if you don't have some table field, then you will not see it)
  '         <Id>12345
  '      <Country>                        (copy of Area.lib - Country table, cloned, so even if you don't have some table field, then you will not see it)
  '         <Format>
  '            C A NNNN N

  Public gFirstAreaId As Long = 0

  ''' <summary>
  ''' Builds a "Location" packet for sTel, as seen from home location iLocationId, and writes the
  ''' rebuilt dialable number back into the caller's sTel through ByRef. Processing runs in three
  ''' stages: prefix clean-up (leading "+", US leading 1, Mexican "01"); classification as
  ''' international, national or local, which yields a reader row; and the shared CheckRes stage,
  ''' which fills area, country, validity, the DisplayTel template and time zones. bCleanCalled only
  ''' changes the local-number path.
  ''' </summary>
  Public Function GetLocation(ByRef sTel As String, iLocationId As Int32, bCleanCalled As Boolean) As UCClient.dbPacket
    'NOTE: LocationId = 0 means NO DEFAULT LOCATION!?

    Dim bIntl As Boolean
    Dim lTimeZoneId, lTimeZoneId2 As Long

    ' In every routine of this module, the EndSub handler logs the error and then resumes at the
    ' statement after the one that failed. A runtime error therefore yields a partly filled result
    ' instead of an exception.
    On Error GoTo EndSub
    '<Location>                        
    '   <Tel>10006
    '   <DisplayTel>
    '   <Area\...>
    '   <Country\...>
    '   <Valid>1
    '   <Mobile>1
    '   <NonGeographic>
    '   <DisplayName>
    '   <TimeZone\...>

    Dim iDigits, iTemp, iLenMin, iLenMax As Integer
    Dim oArea, oCountry As UCClient.dbPacket
    Dim sLocalAreaName As String
    Dim oTemp As Mono.Data.Sqlite.SqliteDataReader
    Dim sLocalAreaCode As String
    Dim sDesc As String = ""

    ' With LocationId 0 there is no home country to interpret prefixes against, so an empty packet
    ' is returned and sTel is left untouched.
    If iLocationId = 0 Then
      '-- No LocationId: Return as it is.
      Return New UCClient.dbPacket()
    End If

    Dim sFormat, sIDD, sNewFormat, sTemp, sStd As String
    Dim oTimeZone, oTimeZone2 As UCClient.dbPacket
    Dim oNewLocation As UCClient.dbPacket
    ' -1 falls back to the first location already cached in gLocations.
    If iLocationId = -1 Then
      '-- This can happen if Phone.ini is messed up, or if MyAreaId has a wrong LocationId
      oNewLocation = gLocations.SubPacket(1)
    Else
      '-- Clone package to new for the return
      oNewLocation = gLocations.SubPacket("Loc" & iLocationId)
    End If
    ' On a cache miss, AddLocation reads the Area and Country rows and caches the result, so the
    ' next call for the same id is served from gLocations.
    If oNewLocation Is Nothing OrElse Not oNewLocation.Valid Then
      oNewLocation = AddLocation(iLocationId)
    End If
    oNewLocation = oNewLocation.Clone()

    '-- Read Country codes (Will be jumbled up during the process below)
    sIDD = oNewLocation.Value("Country\InternationalAccess")
    sStd = oNewLocation.Value("Country\StdAccess")

    sLocalAreaName = ""
    sNewFormat = ""

    '-- Return result
    GetLocation = New UCClient.dbPacket("Location")

    oCountry = oNewLocation.SubPacket("Country")
    oArea = oNewLocation.SubPacket("Area")
    ' Template letters: C is the country code, S the national (STD) access code, A the area code,
    ' and each N is one subscriber digit. A template without C gets one prefixed, because the
    ' international form needs a place to put "+code".
    sFormat = oCountry.Value("Format")
    If Len(sFormat) = 0 Then
      sFormat = "C (SA) NNN N"
    ElseIf InStr(sFormat, "C") = 0 Then
      sFormat = "C " & sFormat
    End If

    '////////////////////////////////////////////////////////////
    ' SANITIZE NUMBER by adding IDD for CID numbers that already have the +
    ' Sanitized must not have a + in the number because only digits can be used for dialing
    '////////////////////////////////////////////////////////////
    If Left(sTel, 1) = "+" Then
      ' A caller-ID "+" is turned into the home IDD so that only digits remain. For example, with
      ' IDD "00", "+4930123" becomes "004930123".
      sTel = sIDD & Mid(sTel, 2)
    End If

    '////////////////////////////////////////////////////////////
    '   FIRST: Read Return numbers
    '////////////////////////////////////////////////////////////

    If sIDD = "011" Then
      'USA: Skip leading 1 for return numbers
      If Left(sTel, 1) = "1" Then
        ' Only exact 11-digit numbers lose the leading 1: "12125550100" becomes "2125550100",
        ' while a 10-digit "1234567890" is kept as it is.
        If Len(sTel) = 11 Then
          sTel = Mid(sTel, 2)
        End If
      End If
    End If

    If oNewLocation.Value("Country\Code") = "52" Then
      '-- only Mexico
      If Left(sTel, 2) = "01" Then sTel = Mid(sTel, 3)
    End If

    sTemp = DigitsOnly(sTel, False)
    GetLocation.Value("Tel") = sTemp

    ' The Len(sIDD) > 0 guard is needed because Left(x, 0) = "" would otherwise match every
    ' number.
    If Left(sTemp, Len(sIDD)) = sIDD And Len(sIDD) > 0 Then
      '-- International numbers and Return numbers
      sTemp = Mid(sTemp, Len(sIDD) + 1)

      ' GetLocationRes takes sTemp ByRef and may shorten it: it strips a country code on a
      ' country-only match, or removes the STD code after a country code.
      oTemp = GetLocationRes(sTemp)

    Else

      ' When StdAccess is empty this test is true for every number. Numbers no longer than the
      ' country's RemainderMax are then handled as local, and longer ones as national.
      If Left(sTemp, Len(sStd)) = sStd Then
        If Len(sStd) = 0 And Len(sTemp) <= oCountry.Value("RemainderMax", 0) Then
          'no STD code
        Else
          '-- Std access code
          If Left(sTemp, Len(sStd)) = sStd Then
            sTemp = Mid(sTemp, Len(sStd) + 1)
          End If

          ' National form is converted to international digits. With Std "0" and country code
          ' "49", "0301234567" becomes "301234567" and then "49301234567".
          sTemp = oCountry.Value("Code") & sTemp

          oTemp = GetLocationRes(sTemp)
          GoTo CheckRes
        End If
      End If

      '////////////////////////////////////////////////////////////
      '   SECOND: Local Number
      '     determines which LENGTH of local number is correct, to make local numbers only valid for local countries because
      '     extension lengths don't match. Therefore, Local codes should link to Country and have a RemainderMax (and maybe also RemainderMin)
      '////////////////////////////////////////////////////////////

      'SPECIAL CASES FIRST
      oTemp = GetSpecialRes(sTemp, oCountry.Value("Id", 0))
      ' No entry in the Special table matched this country, so the number is treated as a local
      ' subscriber number of the home area.
      If oTemp Is Nothing OrElse Not oTemp.HasRows Then

        iLenMin = oArea.Value("RemainderMin", 0)
        iLenMax = oArea.Value("RemainderMax", 0)

        ' Too short: the reader is closed and left Nothing, so CheckRes is skipped and DisplayTel
        ' is just the bare digits.
        If (iLenMin > 0 And Len(sTemp) < iLenMin) Then
          'Too few digits
          GetLocation.Value("Valid", True) = "0"
          If Not oTemp Is Nothing Then
            oTemp.Close()
            oTemp = Nothing
          End If

        ElseIf bCleanCalled Then
          ' Without bCleanCalled, an acceptably long local number gets no area data here. oTemp
          ' stays without rows, so it also leaves CheckRes untouched.
          If (iLenMax > 0 And Len(sTemp) > iLenMax) Then
            'Too many digits
            GetLocation.Value("Valid", True) = "0"
          Else
            'value is ok
            GetLocation.Value("Valid") = "1"
          End If

          GetLocation.Append(oArea.Clone())
          GetLocation.Value("DisplayName") = oArea.Value("Name")
          GetLocation.Value("Valid") = "1"

          ' Looks up the home area's own code so that CheckRes has a row for the home area. The
          ' China branch replaces this reader with a lookup of the number itself.
          oTemp = GetLocationRes(oArea("Code"))

          '////////////////////////////////////////
          If oCountry.Value("Code") = "86" AndAlso Left(sTemp, 1) = "1" Then
            ' For China, a local number starting with 1 gets "86" prepended and is looked up on
            ' its own, instead of being put behind the home area code.
            sTemp = "86" & sTemp

            If oTemp IsNot Nothing Then oTemp.Close()
            oTemp = GetLocationRes(sTemp)

          ElseIf oArea.Value("Digits", 0) = 0 Then
            'City Code
            sTemp = oArea.Value("Code") & sTemp

          Else
            'LocalCode
            'France: sLocalAreaCode can be 12, while number is 123/456/78
            sTemp = Left(oArea.Value("Code"), Len(oCountry.Value("Code")) + oArea.Value("Digits", 0)) & sTemp
          End If
          '////////////////////////////////////////

        End If

      Else

        'we've found it
        GetLocation.Value("DisplayName") = oTemp("Name")
        ' A Special row supplies the name and marks the number non-geographic. oTemp is closed
        ' below, so CheckRes is skipped and DisplayTel becomes the bare digits.
        sFormat = oTemp("Format") & ""
        GetLocation.Value("NonGeographic") = "1"
        GetLocation.Value("Valid") = "1"

        oArea = New UCClient.dbPacket("Area")

        If Not oTemp Is Nothing Then
          oTemp.Close()
          oTemp = Nothing
        End If
      End If
    End If

    'LOOK FOR LOCATIONS
CheckRes:

    ' All paths that still hold a reader with a row meet here. Its columns prefixed with C come
    ' from the joined Country row.
    If oTemp IsNot Nothing AndAlso oTemp.HasRows Then

      ' Val makes the comparison numeric. If the row belongs to another country, bIntl is set and
      ' the Country subpacket is rewritten with that country's Id, Name and Code, so the appended
      ' Country and the "+code" in the format describe the called country.
      If Len(oTemp("CCode")) > 0 And oTemp("CCode") <> Val(oCountry.Value("Code")) Then
        bIntl = True
        oCountry("Id") = oTemp("CId")
        oCountry("Name") = Trim(oTemp("CName"))
        oCountry("Code") = oTemp("CCode")
      End If

      ' Country columns may be null or absent on some rows. A failing read simply leaves the
      ' previous value in place.
      On Error Resume Next

      '-- Get minumum and maximum lengths
      iLenMin = Val(oTemp("CRemainderMin") & "")
      iLenMax = Val(oTemp("CRemainderMax") & "")
      lTimeZoneId = Val(oTemp("CTimeZoneId") & "") 'TimeZoneID may have different numbers for different cities in the same country
      lTimeZoneId2 = Val(oTemp("CTimeZoneId2") & "")

      On Error GoTo EndSub

      If Len(oTemp("Code") & "") > 0 Then

        ' Strips the country code from the area code: Code "4930" with CCode "49" gives "30".
        sLocalAreaCode = Mid(oTemp("Code"), Len(oTemp("CCode")) + 1)

        Select Case oTemp("Code")

          Case "4420"
            'SPECIAL CASE (replace in FORMAT %A-NNNN-)
            sFormat = Replace(sFormat, "A-NNN-", "A-NNNN-")

        End Select

        'A: STD number (09-999)
        If Val(oTemp("Digits") & "") > 0 Then
          'move input digits to STD number
          If Len(sLocalAreaCode) > Val(oTemp("Digits") & "") Then

            ' The stored code is longer than Digits. The subscriber part starts after country code
            ' plus Digits, and the area code is cut to Digits characters.
            sTemp = Mid(sTemp, Len(oTemp("CCode")) + Val(oTemp("Digits") & "") + 1)
            sLocalAreaCode = Left(sLocalAreaCode, oTemp("Digits"))

          Else

            sTemp = Mid(sTemp, Len(oTemp("Code")) + 1)
            ' The stored code is shorter than Digits, so the missing digits are borrowed from the
            ' subscriber part. With Code "331", CCode "33" and Digits 2, "33123456789" gives area
            ' "12" and subscriber "3456789".
            iDigits = Val(oTemp("Digits") & "") - Len(sLocalAreaCode)
            sLocalAreaCode = sLocalAreaCode & Left(sTemp, iDigits)
            sTemp = Mid(sTemp, iDigits + 1)

          End If
        Else
          ' Without Digits, the whole matched code is removed and the rest is the subscriber
          ' number.
          sTemp = Mid(sTemp, Len(oTemp("Code")) + 1)
        End If

        ' Areas whose language differs from the home country's (missing home value "??") show
        ' their Name plus the country name. Otherwise LocalName is used, falling back to Name.
        If oTemp("LanguageCode") <> oCountry.Value("LanguageCode", "??") Then
          sLocalAreaName = Trim(oTemp("Name") & "")
          sDesc = QT("Location:" & oTemp("CName"))
        Else
          sLocalAreaName = Trim(oTemp("LocalName") & "")
          If Len(sLocalAreaName) = 0 Then sLocalAreaName = Trim(oTemp("Name") & "")
          sDesc = oTemp("CLocalName")
        End If


        ' A fresh Area packet built from the matched row replaces the home area, so nothing of the
        ' home area leaks into the result.
        oArea = New UCClient.dbPacket("Area")
        oArea("Id") = oTemp("Id")
        oArea("Code") = sLocalAreaCode
        oArea("Name") = sLocalAreaName
        oArea("LocalName") = oTemp("LocalName")
        oArea("TimeZoneId") = oTemp("TimeZoneId")
        oArea("Mobile") = oTemp("Mobile")
        oArea("NonGeographic") = oTemp("NonGeographic")
        oArea("RemainderMin") = oTemp("RemainderMin")
        oArea("RemainderMax") = oTemp("RemainderMax")
        oArea("Latitude") = oTemp("Latitude")
        oArea("Longitude") = oTemp("Longitude")

        GetLocation.Value("Mobile") = oTemp("Mobile") & ""
        GetLocation.Value("NonGeographic") = oTemp("NonGeographic") & ""

        On Error Resume Next
        ' Area-level limits and time zone override the country-level ones read above. An area
        ' TimeZoneId also drops the country's second zone.
        If Val(oTemp("RemainderMin") & "") > 0 Then iLenMin = oTemp("RemainderMin")
        If Val(oTemp("RemainderMax") & "") > 0 Then iLenMax = oTemp("RemainderMax")
        If Val(oTemp("TimeZoneID") & "") > 0 Then
          lTimeZoneId = oTemp("TimeZoneId")
          lTimeZoneId2 = 0
        End If
        On Error GoTo EndSub

        'no real digit checking is done like Germany: 030 = 12 digits / 01733 = 7 digits, Switzerland: 31 leading 2 digits not part of the code.
        If iLenMin > 0 And Len(sTemp) < iLenMin Then
          'Too few digits
          GetLocation.Value("Valid", True) = "0"
        ElseIf iLenMax > 0 And Len(sTemp) > iLenMax Then
          'Too many digits
          GetLocation.Value("Valid", True) = "0"
        Else
          'value is ok
          GetLocation.Value("Valid") = "1"
        End If


      Else
        'CASE: Unknown Area Code
        GetLocation.Value("Valid", True) = "0"
        oArea = New UCClient.dbPacket("Area")
        ' The area code is unknown, so the separator after A is removed (case-insensitive). With
        ' an empty A, "%A-NNN-NNNN" becomes "%NNN-NNNN".
        sFormat = Replace(sFormat, "A-", "A", 1, -1, CompareMethod.Text)

      End If

      If Len(sLocalAreaName) = 0 Then sLocalAreaName = Trim(oTemp("CName"))
      ' The country description (sDesc) is appended only for foreign numbers, after a comma.
      GetLocation.Value("DisplayName") = QT("Location:" & sLocalAreaName) & IIf(bIntl And Len(sDesc) > 0, ", " & sDesc, "")
      ' Country, area and format are filled unless the number is known to be too short; a matched
      ' area (Id > 0) is accepted regardless.
      If iLenMin = 0 Or Len(sTemp) >= iLenMin Or oTemp("Id") > 0 Then

        '-- copy the fields from the "Area" table
        GetLocation.Append(oCountry)
        GetLocation.Append(oArea)

        '-- update "Format" output for Country+Area
        sNewFormat = Replace(sFormat, "C", IIf(bIntl, "+" & oCountry.Value("Code"), ""), 1, -1, CompareMethod.Binary)
        sNewFormat = Replace(sNewFormat, "S", IIf(bIntl, "", sStd), 1, -1, CompareMethod.Binary)
        sNewFormat = Replace(sNewFormat, "A", oArea.Value("Code"), 1, -1, CompareMethod.Binary)

      End If

    End If 'oTemp.HasRows

    If oTemp IsNot Nothing Then
      oTemp.Close()
      oTemp = Nothing
    End If

    '-- []Format
    '   C SA NNN N
    '   %A-NNN-NNNN
    '   %A-NNNN-NNNN

    Do While Len(sTemp) > 0 And InStr(sNewFormat, "N") > 0
      ' Each pass fills the leftmost N with the next digit. Digits "1234567" turn " (030) NNN N"
      ' into " (030) 123 4" with "567" left over.
      sNewFormat = Replace(sNewFormat, "N", Left(sTemp, 1), 1, 1)
      sTemp = Mid(sTemp, 2)
    Loop

    ' Surplus digits are appended and unused N placeholders are dropped, giving "(030) 123 4567"
    ' for the example above.
    sNewFormat = Replace(sNewFormat, "N", "") & sTemp
    ' Removes the empty brackets left when both S and A are empty.
    sNewFormat = Trim(Replace(sNewFormat, "() ", ""))

    GetLocation.Value("DisplayTel") = sNewFormat
    ' Tel is rebuilt from the display text and returned to the caller's sTel; international
    ' numbers get the home IDD in front.
    sTel = IIf(bIntl, sIDD, "") & DigitsOnly(sNewFormat, False)
    GetLocation.Value("Tel") = sTel

    '
    'TIMEZONES
    '
    If lTimeZoneId = 0 Then
      ' Without a zone from the matched row, the home location's zone is used.
      lTimeZoneId = Val(oNewLocation.Value("TimeZone\Id"))
    End If

    If lTimeZoneId > 0 Then
      oTimeZone = GetTimeZone("TimeZone", lTimeZoneId)

      If lTimeZoneId2 > 0 Then
        oTimeZone2 = GetTimeZone("TimeZone2", lTimeZoneId2)
        GetLocation.Append(oTimeZone2)

      ElseIf lTimeZoneId <> oNewLocation.Value("TimeZone\Id", 0) Then
        oTimeZone("DisplayName") = QT("TimeZone:" & oTimeZone("Name"))

        iTemp = oTimeZone.Value("GmtOffset", 0) - oNewLocation("TimeZone\GmtOffset", 0)
        oTimeZone("Difference") = IIf(iTemp > 0, "+", "") & iTemp

      End If

      GetLocation.Append(oTimeZone)
    End If

    Exit Function

EndSub:
    DealError(Err.Description & " @ basAreas.GetLocation")
    Resume Next

  End Function

  ''' <summary>
  ''' Returns the area and country found for a number, with the "+" removed. LocationArea is the
  ''' domestic dialing prefix: StdAccess "0" and Code "4930" (CCode "49") give "030", and a
  ''' country-only match gives "". The &amp; "" passes a temporary, so GetLocationRes cannot change
  ''' this sTel.
  ''' </summary>
  Public Function GetLocationFromTel(ByVal sTel As String) As UCClient.dbPacket
    On Error GoTo EndSub

    sTel = Replace(sTel, "+", "")

    Dim oTemp As Mono.Data.Sqlite.SqliteDataReader
    Dim oArea As UCClient.dbPacket

    oTemp = GetLocationRes(sTel & "")
    oArea = New UCClient.dbPacket("Location")

    If oTemp IsNot Nothing Then
      oArea("Area\Id") = oTemp("Id")
      oArea("Area\Name") = oTemp("Name")
      oArea("Area\DialingRule") = oTemp("DialingRule")
      oArea("Area\OverlayCode") = oTemp("OverlayCode")
      oArea("Area\LocalAreas") = oTemp("LocalAreas")
      oArea("Country\Code") = oTemp("CCode")
      oArea("Country\Name") = oTemp("CName")
      oArea("LocationArea") = IIf(Len(oTemp("Code")) > 0, oTemp("StdAccess") & Mid(oTemp("Code"), Len(oTemp("CCode")) + 1), "")
      oArea("Country\InternationalAccess") = oTemp("InternationalAccess")
      oArea("Country\StdAccess") = oTemp("StdAccess") & ""
      oTemp.Close()
    End If

    GetLocationFromTel = oArea
    Exit Function

EndSub:
    DealError(Err.Description & " @ basAreas.GetLocationFromTel")
    Resume Next

  End Function

  ''' <summary>
  ''' Longest-prefix lookup. Area.Code is tried for the full number, then for each shorter prefix
  ''' down to one digit. After that, Country.Code is tried for the first five digits down to one.
  ''' The returned reader is already on its row, and the caller must close it. Returns Nothing if no
  ''' match is found.
  ''' </summary>
  Private Function GetLocationRes(ByRef sTel As String) As Mono.Data.Sqlite.SqliteDataReader

    On Error GoTo EndSub

    Dim vOK As Boolean
    Dim oConnCmd As Mono.Data.Sqlite.SqliteCommand = Nothing
    Dim oTemp As Mono.Data.Sqlite.SqliteDataReader = Nothing

    If gLocConn Is Nothing Then
      InitializeLocation()
    End If

    vOK = False

AskLocation:

    '-- First, try to read full sTel. If not found, go to left 25, 24, ... and then shortest is 1(0)
    Dim sTemp As String
    Dim sStd As String

    sTemp = sTel
    Do While Len(sTemp) > 0

      oConnCmd = New Mono.Data.Sqlite.SqliteCommand("SELECT Country.Id AS CId, Country.Code AS CCode, Country.Name as CName, Country.LocalName as CLocalName, Country.RemainderMin as CRemainderMin, Country.RemainderMax as CRemainderMax, Country.TimeZoneId as CTimeZoneId, Country.TimeZoneId2 as CTimeZoneId2, Country.LanguageCode, StdAccess, InternationalAccess, Area.* FROM Area left outer join Country ON Area.CountryId  = Country.ID where Area.Code=?", gLocConn)
      oConnCmd.Parameters.AddWithValue("@Code", sTemp)
      oTemp = oConnCmd.ExecuteReader()
      oConnCmd.Dispose()

      If oTemp IsNot Nothing AndAlso oTemp.Read Then
        sStd = oTemp("StdAccess") & ""
        ' Applies to a match whose code equals its country code and is followed by that country's
        ' STD code. The STD code is removed and the search restarts once (vOK), so "4903012" is
        ' retried as "493012". The rewritten number reaches the caller through ByRef.
        If Not vOK AndAlso oTemp("CCode") = sTemp AndAlso Len(sStd) > 0 AndAlso Mid(sTel, Len(sTemp) + 1, Len(sStd)) = sStd Then
          sTel = sTemp & Mid(sTel, Len(sTemp) + Len(sStd) + 1)
          vOK = True
          oTemp.Close()
          GoTo AskLocation
        End If

        Return oTemp
      End If
      If oTemp IsNot Nothing Then oTemp.Close()

      sTemp = Left(sTemp, Len(sTemp) - 1)
    Loop

    ' The Country query returns an empty Code and Id 0. Callers use these two columns to recognise
    ' a country-only match.
    sTemp = Left(sTel, 5)
    Do While Len(sTemp) > 0

      oConnCmd = New Mono.Data.Sqlite.SqliteCommand("SELECT Country.Id AS CId, Country.Code AS CCode, Country.Name as CName, Country.LocalName as CLocalName, Country.RemainderMin as CRemainderMin, Country.RemainderMax as CRemainderMax, Country.TimeZoneId as CTimeZoneId, Country.TimeZoneId2 as CTimeZoneId2, '' as Code, 0 as Id, '' as Name, InternationalAccess, StdAccess FROM Country where Code=?", gLocConn)
      oConnCmd.Parameters.AddWithValue("@Code", sTemp)
      oTemp = oConnCmd.ExecuteReader()
      oConnCmd.Dispose()

      If oTemp IsNot Nothing AndAlso oTemp.Read Then
        sStd = oTemp("StdAccess") & ""
        If Not vOK AndAlso oTemp("CCode") = sTemp AndAlso Len(sStd) > 0 AndAlso Mid(sTel, Len(sTemp) + 1, Len(sStd)) = sStd Then
          sTel = sTemp & Mid(sTel, Len(sTemp) + Len(sStd) + 1)
          vOK = True
          oTemp.Close()
          GoTo AskLocation
        End If

        ' On a country-only match, the caller's sTel loses the country code and keeps only the
        ' remainder.
        sTel = Mid(sTel, Len(sTemp) + 1)

        Return oTemp
      End If
      If oTemp IsNot Nothing Then oTemp.Close()

      sTemp = Left(sTemp, Len(sTemp) - 1)
    Loop

    Return Nothing

EndSub:
    DealError(Err.Description & " @ basAreas.GetLocationRes")
    Resume Next

  End Function

  ''' <summary>
  ''' Longest-prefix search in the Special table, limited to the given country. Returns a reader
  ''' already on the matching row, or Nothing. Because sTel is ByVal, the caller's number is not
  ''' shortened.
  ''' </summary>
  Private Function GetSpecialRes(ByVal sTel As String, CountryId As Long) As Mono.Data.Sqlite.SqliteDataReader

    On Error GoTo EndSub

    Dim oConnCmd As Mono.Data.Sqlite.SqliteCommand
    Dim oTemp As Mono.Data.Sqlite.SqliteDataReader
    Dim sTemp As String

    sTemp = sTel
    Do While Len(sTemp) > 0

      oConnCmd = New Mono.Data.Sqlite.SqliteCommand("SELECT * from Special where Code=? and CountryId=" & CountryId, gLocConn)
      oConnCmd.Parameters.AddWithValue("@Code", sTemp)
      oTemp = oConnCmd.ExecuteReader()
      oConnCmd.Dispose()

      If oTemp.Read Then
        sTel = Mid(sTel, Len(sTemp) + 1)
        Return oTemp
      End If
      oTemp.Close()

      sTemp = Left(sTemp, Len(sTemp) - 1)
    Loop

    Return Nothing

EndSub:
    DealError(Err.Description & " @ basAreas.GetSpecialRes")
    Resume Next

  End Function

  ''' <summary>
  ''' Loads one TimeZone row into a packet named sName (TimeZone or TimeZone2). A null id, a zero id
  ''' or a missing row returns Nothing.
  ''' </summary>
  Private Function GetTimeZone(ByVal sName As String, TimeZoneId As Object) As UCClient.dbPacket

    On Error GoTo EndSub

    Dim oConnCmd As Mono.Data.Sqlite.SqliteCommand
    Dim oTemp As Mono.Data.Sqlite.SqliteDataReader
    Dim oTimeZone As UCClient.dbPacket = Nothing

    If VarType(TimeZoneId) = VariantType.Null Then Return Nothing

    ' Adding 0 coerces the Object to a number before the zero test and the SQL text.
    TimeZoneId = TimeZoneId + 0

    If TimeZoneId = 0 Then Return Nothing

    oConnCmd = New Mono.Data.Sqlite.SqliteCommand("SELECT * from TimeZone where Id=" & TimeZoneId, gLocConn)
    oTemp = oConnCmd.ExecuteReader()
    oConnCmd.Dispose()

    If oTemp.Read Then
      oTimeZone = New UCClient.dbPacket(sName)
      oTimeZone("Id") = TimeZoneId
      oTimeZone("Code") = oTemp("Code") & ""
      oTimeZone("Name") = oTemp("Name") & ""
      oTimeZone("GmtOffset") = oTemp("GmtOffset")
    End If
    oTemp.Close()

    Return oTimeZone

EndSub:
    DealError(Err.Description & " @ basAreas.GetTimeZone")
    Resume Next

  End Function

  ''' <summary>
  ''' Opens Areas.lib from gCurrPath if the file exists. gLocConn stays Nothing when the file is
  ''' missing or the open fails, so callers will try again on their next use.
  ''' </summary>
  Private Sub InitializeLocation()

    On Error GoTo EndSub

    '-- Open the Locations database
    If Exist(gCurrPath & "Areas.lib") Then
      gLocConn = New Mono.Data.Sqlite.SqliteConnection

      If Environment.Is64BitProcess Then
        gLocConn.ConnectionString = "Data Source=" & gCurrPath & "Areas.lib"
      Else
        gLocConn.ConnectionString = "Data Source=" & gCurrPath & "Areas.lib"
      End If

      gLocConn.Open()
      If gLocConn.State <> ConnectionState.Open Then gLocConn = Nothing
    End If

    Exit Sub

EndSub:
    DealError(Err.Description & " @ basAreas.InitializeLocation")
    Resume Next

  End Sub

#End Region

  ''' <summary>
  ''' Loads and caches a home location as "Loc&lt;id&gt;". All Area columns are copied under Area\
  ''' and all Country columns under Country\, with LocalArea and Country holding the plain codes,
  ''' plus a TimeZone subpacket. Returns the cached packet when one exists.
  ''' </summary>
  Public Function AddLocation(ByVal iLocationId As Int32) As UCClient.dbPacket

    On Error GoTo EndSub

    Dim oAreas As Mono.Data.Sqlite.SqliteCommand
    Dim oArea As Mono.Data.Sqlite.SqliteDataReader
    Dim sAreaCode, sCountryCode As String
    Dim oLocation As New UCClient.dbPacket("Loc" & iLocationId)

    If iLocationId = 0 Then Return Nothing

    '-- Already exist
    If gLocations.HasSubPacket("Loc" & iLocationId) Then
      Return gLocations.SubPacket("Loc" & iLocationId)
    End If

    '-- Open the Locations database
    If gLocConn Is Nothing Then
      InitializeLocation()

      If gLocConn Is Nothing Then
        ' Without a database, an empty packet is returned and not cached, so a later call can
        ' retry.
        Return oLocation
      End If
    End If

    ' Remembers the first LocationId that reaches the database.
    If gFirstAreaId = 0 Then gFirstAreaId = iLocationId

    '-- SELECT Area.* FROM Area where Area.Id=iLocationId
    oAreas = New Mono.Data.Sqlite.SqliteCommand("SELECT * FROM Area where Id=" & iLocationId, gLocConn)
    oArea = oAreas.ExecuteReader()
    oAreas.Dispose()

    If oArea.Read Then
      sAreaCode = oArea("Code")
      oLocation("LocalArea") = sAreaCode
      ' GetName and GetValue are zero-based, hence I - 1.
      For I As Integer = 1 To oArea.FieldCount
        oLocation("Area\" & oArea.GetName(I - 1)) = oArea.GetValue(I - 1)
      Next
      oArea.Close()

      '-- SELECT Country.* FROM Country where Country.Id=Area.CountryId
      oAreas = New Mono.Data.Sqlite.SqliteCommand("SELECT * FROM Country where Id=" & oLocation.Value("Area\CountryId"), gLocConn)
      oArea = oAreas.ExecuteReader()
      oAreas.Dispose()

      If oArea.Read Then
        sCountryCode = oArea("Code")
        oLocation("Country") = sCountryCode
        For I As Integer = 1 To oArea.FieldCount
          oLocation("Country\" & oArea.GetName(I - 1)) = oArea.GetValue(I - 1)
        Next
      End If
      oArea.Close()
    Else
      oArea.Close()
    End If


    '-- Append TimeZone.
    oLocation.Append(GetTimeZone("TimeZone", Val(oLocation.Value("Area\TimeZoneId", ""))))

    gLocations.Append(oLocation)
    Return oLocation

EndSub:
    DealError(Err.Description & " @ basAreas.AddLocation")
    Resume Next

  End Function


  ''' <summary>
  ''' Converts a number to "+" form. A country-only match with a leading STD code becomes "+CCode"
  ''' followed by the rest. A number with no match loses the "+" in front of "+0". For an area
  ''' match, "+" is prepended to the original text.
  ''' </summary>
  Public Function FixInternational_Deprecated(ByVal sTel As String)

    '////////////////////////////////////////////////////////////
    ' Purpose: Replace 0 with + for International numbers.
    '////////////////////////////////////////////////////////////

    On Error GoTo EndSub

    Dim oTemp As Mono.Data.Sqlite.SqliteDataReader
    Dim sTemp As String

    sTemp = DigitsOnly(sTel, False)
    oTemp = GetLocationRes(sTemp)

    If oTemp Is Nothing Then

      If Left(sTel, 2) = "+0" Then sTel = Mid(sTel, 2)

    ElseIf Val(oTemp("Id") & "") = 0 Then
      '-- No local code found
      If Left(sTemp, Len(oTemp("StdAccess") & "")) = oTemp("StdAccess") & "" Then
        '-- Replace 0 with +xx (international code) if STD code exists
        sTel = "+" & oTemp("CCode") & Mid(sTemp, Len(oTemp("StdAccess")) + 1)
      End If

    ElseIf Left(sTel, 1) <> "+" Then
      sTel = "+" & sTel

    End If

    Return sTel

EndSub:
    DealError(Err.Description & " @ basAreas.FixInternational_Deprecated: " & sTel)
    Resume Next

  End Function

  ''' <summary>
  ''' Converts a number to "+" form like the routine above, with two differences. For an area match
  ''' it only normalises numbers that already start with "+", rewriting them as "+" plus the digits.
  ''' It also closes the reader.
  ''' </summary>
  Public Function FixInternational(ByVal sTel As String)

    '////////////////////////////////////////////////////////////
    ' Purpose: Replace 0 with + for International numbers.
    '////////////////////////////////////////////////////////////

    On Error GoTo EndSub

    Dim oTemp As Mono.Data.Sqlite.SqliteDataReader
    Dim sTemp As String

    sTemp = DigitsOnly(sTel, False)
    ' sTemp is passed ByRef. On a country-only match it comes back without the country code, and
    ' that remainder is what the STD test below checks.
    oTemp = GetLocationRes(sTemp)

    If oTemp Is Nothing Then

      If Left(sTel, 2) = "+0" Then sTel = Mid(sTel, 2)

    ElseIf Val(oTemp("Id") & "") = 0 Then
      '-- No local code found
      If Left(sTemp, Len(oTemp("StdAccess") & "")) = oTemp("StdAccess") & "" Then
        '-- Replace 0 with +xx (international code) if STD code exists
        sTel = "+" & oTemp("CCode") & Mid(sTemp, Len(oTemp("StdAccess") & "") + 1)
      End If

    ElseIf Left(sTel, 1) = "+" Then
      '-- CAN START WITH +
      sTel = "+" & sTemp

    End If

    ' Closes the reader returned by GetLocationRes, as every caller must.
    If oTemp IsNot Nothing Then oTemp.Close()

    Return sTel

EndSub:
    DealError(Err.Description & " @ basAreas.FixInternational: " & sTel)
    Resume Next

  End Function

End Module
