Imports UCClient

Public Class UCClientDataTests

    ' Communicator's tray-menu item, its Text filled by Translate: a comma inside a value stays in that value.
    <Fact>
    Public Sub PacketTextAndPaths()
        Dim sText As String = New Translation().Translate("Exit <1>", False, "Acme, Inc", "")
        Dim xItem As New dbPacket("Item", "Type=Item,Action=Quit(),Picture=Exit16,Translated=1,Text=" & sText)
        Assert.Equal("Quit()", xItem("Action"))
        Assert.Equal("Exit Acme, Inc", xItem("Text"))
        Assert.Equal("", xItem("Policy"))
        Assert.Equal("Yes", xItem.Value("Consult", "Yes"))
        Assert.StartsWith("<Packet>", New dbPacket("", "Refresh=1").OuterXml)

        ' Setting a path creates the elements on it; a leading backslash starts at the document element.
        xItem("Call\CalledContact\DisplayTel") = "201"
        Assert.True(xItem.HasSubPacket("Call\CalledContact"))
        Assert.Equal("201", xItem.SubPacket("Call").Value("CalledContact\DisplayTel"))
        Assert.Equal("201", xItem.SubPacket("Call").Value("\Item\Call\CalledContact\DisplayTel"))
        Assert.Equal("", xItem.SubPacket("Call").Value("\Other\Call\CalledContact\DisplayTel"))
        Assert.False(xItem.SubPacket("Missing").Valid)
        Assert.False(xItem.HasValue("Missing"))
        Assert.Equal("Type", xItem.SubPacket(1).XmlElement.Name)
        Assert.False(xItem.SubPacket(99).Valid)
        ' "#n" is the n-th child whatever its name (frmContact's Telephone\#1).
        Dim xContact As New dbPacket("Contact", "Name=Ann")
        xContact("Telephone\Work") = "201" : xContact("Telephone\Mobile") = "202"
        Assert.Equal("202", xContact("Telephone\#2"))
        Assert.Equal("", xContact("Telephone\#3"))

        ' A sub-packet is the parent's own element: a change through it shows in the parent (devSip's call records).
        xItem.SubPacket("Call", False).Remove("CalledContact")
        Assert.False(xItem.HasValue("Call\CalledContact"))

        ' Setting a sub-packet by name replaces it under that name (devEquipment's directory).
        Dim xDir As New dbPacket("Directory")
        xDir.SubPacket("Dev201") = New dbPacket("Device", "Name=Ann")
        xDir.SubPacket("Dev201") = New dbPacket("Device", "Name=Bob")
        Assert.Equal(1, xDir.Count)
        Assert.Equal("Bob", xDir("Dev201\Name"))

        ' Dates are written so that CDate reads them back; attributes read with a default.
        Dim dStart As New Date(2026, 3, 4, 5, 6, 7)
        xItem("Start") = dStart
        Assert.Equal(dStart, CDate(xItem("Start")))
        Assert.Equal("5060", xItem.Attribute("port", "5060"))
        xItem.Attribute("port") = "5070"
        Assert.Equal("5070", xItem.Attribute("port", "5060"))

        Dim xJson As New dbPacket("Packet", "A=1")
        xJson("B\C") = "2"
        Assert.Equal("{""A"":""1"",""B"":{""C"":""2""}}", xJson.ToJson(""))
    End Sub

    ' One value, two spellings: devEquipment's ConfigControl writes the server as IP, its device reads Ip; devSip's frmContact
    ' reads Address\Main\Postalcode. A name matches whatever its case, and a missing one is made as it is given.
    <Fact>
    Public Sub NamesMatchWhateverTheirCase()
        Dim xConfig As New dbPacket("Account", "Ip=old,Address\Main\PostalCode=1011")
        xConfig.Value("IP", True) = "10.0.0.1"
        Assert.Equal("10.0.0.1", xConfig("Ip"))
        Assert.Single(xConfig.SubPackets("ip"))
        Assert.Equal("1011", xConfig.SubPacket("address").Value("\ACCOUNT\Address\Main\Postalcode"))
        xConfig.Merge(New dbPacket("Update", "IP=10.0.0.2,NoShow=1"))
        Assert.Equal("<Account><Ip>10.0.0.2</Ip><Address><Main><PostalCode>1011</PostalCode></Main></Address><NoShow>1</NoShow></Account>", xConfig.OuterXml)
        Assert.Equal("1", xConfig("noshow"))
    End Sub

    <Fact>
    Public Sub StringToPacketRoundTripAndBadText()
        Dim xContacts As New dbPacket("Contacts")
        xContacts.Append(New dbPacket("Contact", "Id=7,Name=Ann & Bob <ltd>"))
        xContacts.Attribute("Version") = "2"
        Dim xBack As dbPacket = UCDatabase.StringToPacket(xContacts.OuterXml)
        Assert.True(xBack.Valid)
        Assert.Equal(xContacts, xBack)
        Assert.Equal("Ann & Bob <ltd>", xBack.SubPacket("Contact")("Name"))

        For Each sBad As String In {"", "<Contacts><Contact>", "not xml"}
            Dim x As dbPacket = UCDatabase.StringToPacket(sBad)
            Assert.False(x.Valid)
            Assert.Equal("none", x.Value("Name", "none"))
            Assert.Equal(0, x.Count)
            Assert.Null(xContacts.Append(x))
        Next
        Assert.Equal(1, xContacts.Count)
    End Sub

    <Fact>
    Public Sub CloneRenameAndSort()
        Dim xRows As New dbPacket("Entities")
        For Each s As String In {"bob", "Carl", "ann"}
            xRows.Append(New dbPacket("Row", "DisplayName=" & s))
        Next
        Dim xCopy As dbPacket = xRows.Clone("Copy")
        xRows.Sort("DisplayName", True)
        Assert.Equal({"ann", "bob", "Carl"}, xRows.SubPackets().Select(Function(p) CStr(p("DisplayName"))).ToArray())
        xRows.Sort("DisplayName", False)
        Assert.Equal("Carl", xRows.SubPacket(1)("DisplayName"))

        ' The clone is a copy under the new name, untouched by the sort.
        Assert.StartsWith("<Copy>", xCopy.OuterXml)
        Assert.Equal("bob", xCopy.SubPacket(1)("DisplayName"))
        Assert.Equal(xRows.InnerXml.Length, xCopy.InnerXml.Length)
        Assert.Equal(xRows.OuterXml, xRows.Clone("").OuterXml)

        ' Rename keeps the content (devSip's contact form saves its packet as "Values").
        Dim xChild As dbPacket = xRows.SubPacket(2)
        xChild.Rename("Values")
        Assert.True(xRows.HasSubPacket("Values"))
        Assert.Equal("bob", xRows("Values\DisplayName"))

        ' ToStringName: what a combo shows (UCClientUI's DialDevice items).
        xChild.ToStringName = "DisplayName"
        Assert.Equal("bob", xChild.ToString())
    End Sub

    ' A call update merged into the stored record (devSip's PostConnectionEvent): empty values leave the stored ones.
    <Fact>
    Public Sub MergeAndFromJson()
        Dim xStored As New dbPacket("Connection", "Id=C1,State=Ringing")
        xStored("Call\CallerContact\DisplayName") = "Ann"
        Dim xVars As New dbPacket("Packet", "State=Connected")
        xVars("Call\CallerContact\DisplayName") = ""
        xVars("Call\CallerContact\Tel") = "201"
        xStored.Merge(xVars)
        Assert.Equal("Connected", xStored("State"))
        Assert.Equal("Ann", xStored("Call\CallerContact\DisplayName"))
        Assert.Equal("201", xStored("Call\CallerContact\Tel"))
        xStored.Merge(xVars, True)
        Assert.Equal("", xStored.SubPacket("Call\CallerContact\DisplayName").InnerText)

        ' fenveVan's cloud replies: a list under N gives N1, N2; a list in a list gives #1, #2.
        Dim xReply As dbPacket = dbPacket.FromJson("{""access_token"":""t1"",""Data"":[{""Name"":""Ann""},{""Name"":""Bob"",""Id"":7}],""Errors"":[[""Name missing""]]}")
        Assert.Equal("t1", xReply("access_token"))
        Assert.Equal("Bob", xReply.SubPacket("Data2", False)("Name"))
        Assert.Equal("7", xReply("Data2\Id"))
        Assert.False(xReply.SubPacket("Data3", False).Valid)
        Assert.Equal("Name missing", xReply("Errors1\#1"))
        Assert.Equal("Name missing", xReply.SubPacket("Errors1").Clone("")("#1"))
        Assert.Equal("Name missing", xReply.SubPacket("Errors1\#1").Clone("").InnerText)
        Assert.False(dbPacket.FromJson("<html>").Valid)
    End Sub

    <Fact>
    Public Sub ResultSuccessAndFailure()
        Dim xResult As New dbPacket("Packet")
        Dim xRows As dbPacket = xResult.SubPacket("Entities", True)
        xRows.Append(New dbPacket("Contact", "Id=1,DisplayName=Ann"))
        xRows.Append(New dbPacket("Contact", "Id=2,DisplayName=Bob"))
        Dim r As New dbResult("SUCCESS", xResult)
        Assert.True(r.Success)
        Assert.False(r.Pending)
        Assert.Equal(2, r.Count)
        Assert.Equal("1", r.FirstEntity.Id)
        Dim sNames As String = ""
        For Each x As dbPacket In r
            sNames &= x("DisplayName")
        Next
        Assert.Equal("AnnBob", sNames)
        Dim xText As dbPacket = UCDatabase.StringToPacket(r.OuterXml)
        Assert.Equal("SUCCESS", xText.Attribute("Result"))
        Assert.Equal("Bob", xText.SubPacket("Packet\Entities").SubPacket(2)("DisplayName"))

        Dim f As New dbResult("FAILURE", "NOENTITY")
        Assert.False(f.Success)
        Assert.Equal("NOENTITY", f.ErrorText)
        Assert.Equal("No device found", New dbResult("FAILURE", "NOTAVAILABLE", "No device found").ErrorText)
        Assert.False(f.FirstEntity.Valid)
        Assert.Equal(0, f.Count)
        Assert.True(New dbResult("PENDING").Pending)

        ' A refusal built from a service's answer (devEquipment's and fenveVan's ServiceCheck) has its code and text in the packet.
        Dim xAnswer As dbPacket = UCDatabase.StringToPacket("<Packet><Errors><Error>No CRM licence</Error></Errors></Packet>")
        xAnswer("ErrorCode") = "NOPERMISSION"
        xAnswer("Description") = xAnswer("Errors\Error")
        Dim l As New dbResult("FAILURE", xAnswer)
        Assert.Equal("NOPERMISSION", l.ErrorCode)
        Assert.Equal("No CRM licence", l.ErrorText)

        ' A pending result made without a packet still takes values (devSip's PostPendingEvent).
        Dim p As New dbResult
        p.Packet.Value("PendingId") = "9"
        Assert.Equal("9", p("PendingId"))
    End Sub

    <Fact>
    Public Sub ConnectionRecord()
        Dim xPacket As New dbPacket("Connection", "Id=C1,State=connected,Direction=i")
        xPacket("Start") = Now.AddSeconds(-90)
        Dim c As New Connection(xPacket)
        Assert.Equal("CONNECTED", c.State)
        Assert.Equal("Inbound", c.Direction)
        Assert.InRange(c.DurationTotal, 89, 92)
        c("State") = "Held"
        Assert.Equal("Held", xPacket("State"))
        Assert.Equal("Unknown", New Connection().Direction)
        Assert.Equal(0, New Connection().DurationTotal)
    End Sub

    <Fact>
    Public Sub HelpersTextRules()
        For Each s As String In {"secret", "pä$$ wörd,1", "x"}
            Dim sEnc As String = Common.EncodeText(s)
            Assert.NotEqual(s, sEnc)
            Assert.Equal(s, Common.DecodeText(sEnc))
        Next
        Assert.Equal("", Common.DecodeText(Common.EncodeText("")))
        Assert.Equal("Call 201 from Ann", New Translation().Translate("Call <1> from <2>", True, "201", "Ann"))

        Assert.True(Common.IsTrue("Yes") AndAlso Common.IsTrue("1") AndAlso Common.IsTrue(True))
        Assert.False(Common.IsTrue("") OrElse Common.IsTrue("0") OrElse Common.IsTrue("No"))
        Assert.True(Common.IsFalse("No") AndAlso Common.IsFalse("0"))
        Assert.False(Common.IsFalse("") OrElse Common.IsFalse("Yes"))

        Assert.Equal("+31 (0)6 123", Common.DigitsOnly("+31  (0)6 123", True))
        Assert.Equal("31061234", Common.DigitsOnly("+31 (0)6-1234"))
        Assert.Equal("Ann,Main,Street,12", Common.WordsOnly("Ann, Main Street 12.", True))
        Assert.Equal("ab", Common.ZTrim(" ab" & Chr(0) & "x"))
    End Sub
End Class
