''' <summary>
''' A named packet of values over one XmlElement: child elements are values or sub-packets,
''' reached by backslash paths ("Call\CalledContact\DisplayTel"); a leading backslash starts at the
''' document element ("\config\sip\proxy"). A packet without an element is not Valid.
''' </summary>
Public Class dbPacket
    Implements IEnumerable

    ''' <summary>
    ''' The wrapped element; Nothing makes the packet invalid, and most members then return "", an
    ''' empty list or an invalid packet. Sub-packets wrap elements of the same document, so an edit
    ''' made through a sub-packet changes its parent too.
    ''' </summary>
    Private m_Element As XmlElement
    ''' <summary>
    ''' Name of the value that ToString shows; Clone carries it over.
    ''' </summary>
    Private m_ToStringName As String = ""

    Public Sub New()
        ' Creates a new document whose root element is named "Packet".
        Me.New("Packet", "")
    End Sub

    ''' <summary>sValues: comma-separated name=value pairs; a part without "=" belongs to the value before it.</summary>
    Public Sub New(ByVal sName As String, Optional ByVal sValues As String = "")
        ' An empty name falls back to "Packet".
        If Len(sName) = 0 Then sName = "Packet"
        Dim xDoc As New XmlDocument
        m_Element = xDoc.CreateElement(XmlName(sName))
        ' The element becomes the document element, so a path with a leading backslash starts at
        ' this packet.
        xDoc.AppendChild(m_Element)
        If Len(sValues) = 0 Then Exit Sub
        Dim sLast As String = ""
        ' A part without "=" is added to the previous value together with its comma: "a=1,b=2,3"
        ' gives a="1" and b="2,3". A leading part that has no "=" is dropped, because sLast is
        ' still empty.
        For Each sPart As String In Split(sValues, ",")
            ' InStr is 1-based and finds the first "=", so "x=a=b" stores x="a=b"; the name is
            ' trimmed but the value is not.
            Dim i As Integer = InStr(sPart, "=")
            If i > 0 Then
                sLast = Trim(Left(sPart, i - 1))
                Value(sLast) = Mid(sPart, i + 1)
            ElseIf Len(sLast) > 0 Then
                ' Reads the value stored so far and writes it back with the comma and the extra
                ' part.
                Value(sLast) = Value(sLast) & "," & sPart
            End If
        Next
    End Sub

    Public Sub New(ByVal x As XmlElement)
        ' The element is wrapped without a copy; passing Nothing gives an invalid packet.
        m_Element = x
    End Sub

    Public Shared Widening Operator CType(ByVal x As XmlElement) As dbPacket
        ' Lets an XmlElement be passed wherever a dbPacket is expected; the result shares that
        ' element.
        Return New dbPacket(x)
    End Operator

#Region "Paths"
    ''' <summary>
    ''' Walks sPath from this element and returns the element found, or Nothing when the packet is
    ''' invalid or a step is missing and bCreate is False; with bCreate every missing step is
    ''' appended.
    ''' </summary>
    Private Function FindElement(ByVal sPath As String, ByVal bCreate As Boolean) As XmlElement
        If m_Element Is Nothing Then Return Nothing
        Dim xNode As XmlElement = m_Element
        If Left(sPath, 1) = "\" Then
            ' From the document element, whose name is the first part.
            Dim xRoot As XmlElement = m_Element
            ' Climbs until the parent is no longer an element (the XmlDocument), which reaches the
            ' document root even from a sub-packet.
            While TypeOf xRoot.ParentNode Is XmlElement
                xRoot = xRoot.ParentNode
            End While
            ' The limit of 2 separates the root name from the rest: "\config\sip\proxy" gives
            ' "config" and "sip\proxy".
            Dim sParts() As String = Split(Mid(sPath, 2), "\", 2)
            ' The root must carry the first name, ignoring case; otherwise the result is Nothing
            ' even with bCreate, since the root is never created or renamed.
            If Not String.Equals(XmlName(sParts(0)), xRoot.Name, StringComparison.OrdinalIgnoreCase) Then Return Nothing
            ' "\config" alone returns the root itself.
            If UBound(sParts) = 0 Then Return xRoot
            xNode = xRoot
            sPath = sParts(1)
        End If
        ' An empty path means this packet's own element, so Value("") reads its whole text.
        If Len(sPath) = 0 Then Return xNode
        For Each sName As String In Split(sPath, "\")
            ' Empty segments are skipped, so "a\\b" and "a\b\" both reach a\b.
            If Len(sName) = 0 Then Continue For
            Dim xNext As XmlElement = Nothing
            ' "#n" counts element children only, from 1: with children a, a text node and b, "#2"
            ' is b.
            If Left(sName, 1) = "#" AndAlso IsNumeric(Mid(sName, 2)) Then
                ' "#n": the n-th child, whatever its name.
                Dim iAt As Integer = CInt(Mid(sName, 2))
                For Each xChild As XmlNode In xNode.ChildNodes
                    If TypeOf xChild Is XmlElement Then iAt -= 1
                    If iAt = 0 Then xNext = xChild : Exit For
                Next
                If xNext IsNot Nothing Then xNode = xNext : Continue For
                ' A missing "#n" with bCreate falls through and is created as a new last element
                ' whose name is "#n" escaped by XmlName.
                If Not bCreate Then Return Nothing
            End If
            sName = XmlName(sName)
            ' Names are escaped and then matched ignoring case; the first match wins, so later
            ' children of the same name are reachable only by "#n".
            xNext = Child(xNode, sName)
            If xNext Is Nothing Then
                If Not bCreate Then Return Nothing
                ' The new element is created in this document and appended last.
                xNext = xNode.OwnerDocument.CreateElement(sName)
                xNode.AppendChild(xNext)
            End If
            xNode = xNext
        Next
        Return xNode
    End Function

    ''' <summary>The first child element named sXmlName (as it stands in the XML), whatever its case.</summary>
    Private Shared Function Child(ByVal xNode As XmlElement, ByVal sXmlName As String) As XmlElement
        For Each xChild As XmlNode In xNode.ChildNodes
            ' Only element children count; text and comment nodes are skipped.
            If TypeOf xChild Is XmlElement AndAlso String.Equals(xChild.Name, sXmlName, StringComparison.OrdinalIgnoreCase) Then Return xChild
        Next
        Return Nothing
    End Function

    ''' <summary>Any text can name a value: what XML does not take in a name is escaped (XmlConvert).</summary>
    Private Shared Function XmlName(ByVal sName As String) As String
        ' Reading and writing both pass through here, so a name such as "First Name" finds the
        ' element that was stored under it.
        Return XmlConvert.EncodeLocalName(sName)
    End Function

    ''' <summary>A copy of x in this packet's document, named sXmlName (an element name as it stands in the XML) if given.</summary>
    Private Function Import(ByVal x As XmlElement, ByVal sXmlName As String) As XmlElement
        Dim xNew As XmlElement
        ' A rename cannot be done in place, so a new element is built, the attributes are copied
        ' one by one and the content is copied through InnerXml.
        If Len(sXmlName) > 0 AndAlso sXmlName <> x.Name Then
            xNew = m_Element.OwnerDocument.CreateElement(sXmlName)
            For Each a As XmlAttribute In x.Attributes
                xNew.SetAttribute(a.Name, a.Value)
            Next
            xNew.InnerXml = x.InnerXml
        Else
            ' Without a rename, a deep ImportNode copy; either way the result is a copy in this
            ' document and x itself is left untouched.
            xNew = m_Element.OwnerDocument.ImportNode(x, True)
        End If
        Return xNew
    End Function
#End Region

#Region "Values"
    ''' <summary>The text at sPath; vDefault (or "") when it is missing or empty. Setting creates the path.</summary>
    Default Public Property Value(ByVal sName As String, Optional ByVal vDefault As Object = Nothing) As Object
        Get
            Dim x As XmlElement = FindElement(sName, False)
            ' An element that holds only empty sub-elements also has empty InnerText and therefore
            ' reads as the default; a sub-packet reads as all its descendant text joined.
            If x Is Nothing OrElse Len(x.InnerText) = 0 Then
                ' "" rather than Nothing, so results can be concatenated or compared without a
                ' null check.
                If vDefault Is Nothing Then Return ""
                Return vDefault
            End If
            Return x.InnerText
        End Get
        Set(ByVal vValue As Object)
            ' Writes to an invalid packet are ignored.
            If m_Element Is Nothing Then Exit Property
            Dim x As XmlElement = FindElement(sName, True)
            If TypeOf vValue Is dbPacket Then
                ' Only the children of the given packet are copied, so the target keeps the name
                ' taken from sName.
                x.InnerXml = CType(vValue, dbPacket).InnerXml
            ElseIf vValue Is Nothing OrElse IsDBNull(vValue) Then
                ' Nothing or DBNull leaves an element with empty text: HasValue then reports True,
                ' while the getter returns the default.
                x.InnerText = ""
            ElseIf TypeOf vValue Is Date Then
                ' Dates take one fixed year-month-day, 24-hour pattern.
                x.InnerText = Format(vValue, "yyyy-MM-dd HH:mm:ss")
            ElseIf TypeOf vValue Is IConvertible Then
                ' Numbers and booleans go through CStr, which follows the current culture.
                x.InnerText = CStr(vValue)
            Else
                ' e.g. a Uri or a Version: its text
                x.InnerText = vValue.ToString()
            End If
        End Set
    End Property

    Public Function HasValue(ByVal sName As String) As Boolean
        ' True for any element at the path, even an empty one; HasSubPacket runs the same check.
        Return FindElement(sName, False) IsNot Nothing
    End Function

    Public Function HasSubPacket(ByVal sName As String) As Boolean
        Return FindElement(sName, False) IsNot Nothing
    End Function

    Public Property Id As String
        Get
            ' Id is a child value named "Id", not an attribute.
            Return Value("Id")
        End Get
        Set(ByVal value As String)
            Me.Value("Id") = value
        End Set
    End Property

    Public Property Attribute(ByVal sName As String, Optional ByVal sDefault As String = "") As String
        Get
            ' Attributes are read and written on this packet's own element only; no path is used.
            If m_Element Is Nothing OrElse Not m_Element.HasAttribute(sName) Then Return sDefault
            Return m_Element.GetAttribute(sName)
        End Get
        Set(ByVal value As String)
            If m_Element IsNot Nothing Then m_Element.SetAttribute(sName, value)
        End Set
    End Property

    Public Sub Remove(ByVal sName As String)
        Dim x As XmlElement = FindElement(sName, False)
        ' This packet's own element is never removed, and a missing path does nothing.
        If x IsNot Nothing AndAlso x IsNot m_Element AndAlso x.ParentNode IsNot Nothing Then x.ParentNode.RemoveChild(x)
    End Sub
#End Region

#Region "Sub-packets"
    ''' <summary>The element at sPath, shared with this packet; an invalid packet when missing and not bCreate.</summary>
    Public Property SubPacket(ByVal sName As String, Optional ByVal bCreate As Boolean = False) As dbPacket
        Get
            ' The result shares the found element, so changes made through it appear here; a
            ' missing path without bCreate gives an invalid packet.
            Return New dbPacket(FindElement(sName, bCreate))
        End Get
        Set(ByVal value As dbPacket)
            ' An invalid or missing value, or an invalid packet, changes nothing.
            If m_Element Is Nothing OrElse value Is Nothing OrElse Not value.Valid Then Exit Property
            Dim x As XmlElement = FindElement(sName, True)
            ' Creates the path if needed, then swaps in a copy of the value under the existing
            ' name, including its attributes: setting SubPacket("sip") to a packet named Config
            ' leaves an element "sip" that holds Config's content.
            x.ParentNode.ReplaceChild(Import(value.XmlElement, x.Name), x)
        End Set
    End Property

    ''' <summary>The iIndex-th child packet, 1 for the first.</summary>
    Public ReadOnly Property SubPacket(ByVal iIndex As Integer) As dbPacket
        Get
            Dim l As List(Of dbPacket) = SubPackets()
            ' Out of range gives an invalid packet, not an exception; each call rebuilds the whole
            ' list.
            If iIndex < 1 OrElse iIndex > l.Count Then Return New dbPacket(CType(Nothing, XmlElement))
            Return l(iIndex - 1)
        End Get
    End Property

    Public Function SubPackets(Optional ByVal sName As String = "") As List(Of dbPacket)
        Dim l As New List(Of dbPacket)
        If m_Element Is Nothing Then Return l
        For Each x As XmlNode In m_Element.ChildNodes
            ' Only direct element children count; sName is escaped and compared ignoring case, and
            ' "" takes every child.
            If TypeOf x Is XmlElement AndAlso (Len(sName) = 0 OrElse String.Equals(x.Name, XmlName(sName), StringComparison.OrdinalIgnoreCase)) Then l.Add(New dbPacket(CType(x, XmlElement)))
        Next
        Return l
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        ' For Each over a packet yields its child packets from a list built beforehand, so
        ' changing the children inside the loop does not disturb it.
        Return SubPackets().GetEnumerator()
    End Function

    Public ReadOnly Property Count As Integer
        Get
            ' Counts element children again on every call.
            Return SubPackets().Count
        End Get
    End Property

    ''' <summary>Adds a copy of xPacket as the last child; an invalid packet adds nothing.</summary>
    Public Function Append(ByVal xPacket As dbPacket) As dbPacket
        ' Returns Nothing, not an invalid packet, when either side is invalid.
        If m_Element Is Nothing OrElse xPacket Is Nothing OrElse Not xPacket.Valid Then Return Nothing
        Dim x As XmlElement = Import(xPacket.XmlElement, "")
        m_Element.AppendChild(x)
        ' The returned packet wraps the copy, so later edits to xPacket do not reach this packet.
        Return New dbPacket(x)
    End Function

    ''' <summary>
    ''' Copies the values of xPacket into this packet, sub-packets value by value; an empty value is
    ''' copied only with bEmpty, so it leaves the value here as it is.
    ''' </summary>
    Public Sub Merge(ByVal xPacket As dbPacket, Optional ByVal bEmpty As Boolean = False)
        ' Does nothing when either side is invalid.
        If m_Element Is Nothing OrElse xPacket Is Nothing OrElse Not xPacket.Valid Then Exit Sub
        MergeElement(m_Element, xPacket.m_Element, bEmpty)
    End Sub

    Private Shared Sub MergeElement(ByVal xTo As XmlElement, ByVal xFrom As XmlElement, ByVal bEmpty As Boolean)
        For Each xNode As XmlNode In xFrom.ChildNodes
            If Not TypeOf xNode Is XmlElement Then Continue For
            ' A leaf is an element without element children (XPath "*"); its text is the value.
            Dim bValue As Boolean = xNode.SelectSingleNode("*") Is Nothing
            ' Empty leaves are skipped unless bEmpty: with Name="A" here and Name="" in xPacket,
            ' Name stays "A".
            If bValue AndAlso Len(xNode.InnerText) = 0 AndAlso Not bEmpty Then Continue For
            ' Matching ignores case and takes the first match, so same-named siblings in xFrom
            ' merge into one target: merging <L><i>1</i><i>2</i></L> into an empty packet leaves
            ' one i holding "2".
            Dim xChild As XmlElement = Child(xTo, xNode.Name)
            If xChild Is Nothing Then
                xChild = xTo.OwnerDocument.CreateElement(xNode.Name)
                xTo.AppendChild(xChild)
            End If
            If bValue Then
                ' Setting InnerText replaces any children the target element had; attributes are
                ' never merged.
                xChild.InnerText = xNode.InnerText
            Else
                MergeElement(xChild, xNode, bEmpty)
            End If
        Next
    End Sub

    Public Function Clone(Optional ByVal sNewName As String = Nothing) As dbPacket
        ' Cloning an invalid packet gives another invalid packet.
        If m_Element Is Nothing Then Return New dbPacket(CType(Nothing, XmlElement))
        Dim xNew As New dbPacket
        ' The copy is made in the new packet's own document, renamed when sNewName is given;
        ' Len(Nothing) is 0, so the default keeps the name.
        xNew.m_Element = xNew.Import(m_Element, If(Len(sNewName) > 0, XmlName(sNewName), ""))
        ' The placeholder "Packet" root is replaced, so the clone is the root of a document of its
        ' own and a leading-backslash path then starts at the clone.
        xNew.m_Element.OwnerDocument.ReplaceChild(xNew.m_Element, xNew.m_Element.OwnerDocument.DocumentElement)
        xNew.m_ToStringName = m_ToStringName
        Return xNew
    End Function

    Public Sub Rename(ByVal sNewName As String)
        ' An empty name or the current name does nothing.
        If m_Element Is Nothing OrElse Len(sNewName) = 0 OrElse XmlName(sNewName) = m_Element.Name Then Exit Sub
        Dim xNew As XmlElement = Import(m_Element, XmlName(sNewName))
        ' The old element is swapped out of its parent, and this packet moves to the copy; other
        ' packets still wrapping the old element no longer see the tree.
        If m_Element.ParentNode IsNot Nothing Then m_Element.ParentNode.ReplaceChild(xNew, m_Element)
        m_Element = xNew
    End Sub

    ''' <summary>Orders the children by the text of their value sField, ignoring case.</summary>
    Public Sub Sort(ByVal sField As String, Optional ByVal bAscending As Boolean = True)
        Dim l As List(Of dbPacket) = SubPackets()
        ' Missing fields read as "" and sort first in ascending order; OrderBy is stable, so
        ' descending order, made by Reverse, lists equal keys in reverse of their original order.
        Dim k As List(Of dbPacket) = l.OrderBy(Function(p) CStr(p.Value(sField)), StringComparer.CurrentCultureIgnoreCase).ToList()
        If Not bAscending Then k.Reverse()
        For Each p As dbPacket In k
            ' AppendChild moves an existing child to the end, so appending every child in the new
            ' order rebuilds the sequence; text nodes end up before the elements.
            m_Element.AppendChild(p.m_Element)
        Next
    End Sub
#End Region

#Region "Xml"
    Public ReadOnly Property Valid As Boolean
        Get
            ' Only checks that an element is wrapped; it may still be empty.
            Return m_Element IsNot Nothing
        End Get
    End Property

    ''' <summary>The element at sPath (this packet's own for ""); setting puts a copy of the given one in its place.</summary>
    Public Property XmlElement(Optional ByVal sPath As String = "") As XmlElement
        Get
            ' Returns the live element, not a copy.
            Return FindElement(sPath, False)
        End Get
        Set(ByVal value As XmlElement)
            If value Is Nothing Then Exit Property
            ' The path is never created, so a missing path leaves the packet as it is.
            Dim x As XmlElement = FindElement(sPath, False)
            If m_Element Is Nothing Then
                ' An invalid packet adopts a copy of value as the root of its own new document.
                m_Element = New dbPacket(value).Clone().m_Element
            ElseIf x IsNot Nothing Then
                Dim xNew As XmlElement = Import(value, "")
                If x.ParentNode IsNot Nothing Then x.ParentNode.ReplaceChild(xNew, x)
                ' When the replaced element was this packet's own, the packet follows the copy.
                If x Is m_Element Then m_Element = xNew
            End If
        End Set
    End Property

    Public ReadOnly Property OuterXml As String
        Get
            ' "" for an invalid packet, so Equals treats all invalid packets as equal.
            If m_Element Is Nothing Then Return ""
            Return m_Element.OuterXml
        End Get
    End Property

    Public Property InnerXml As String
        Get
            If m_Element Is Nothing Then Return ""
            Return m_Element.InnerXml
        End Get
        Set(ByVal value As String)
            ' The text is parsed as XML and replaces every child.
            If m_Element IsNot Nothing Then m_Element.InnerXml = value
        End Set
    End Property

    Public Property InnerText As String
        Get
            If m_Element Is Nothing Then Return ""
            Return m_Element.InnerText
        End Get
        Set(ByVal value As String)
            ' Replaces all children, sub-packets included, with a single text.
            If m_Element IsNot Nothing Then m_Element.InnerText = value
        End Set
    End Property

    ''' <summary>JSON of the packet's content; with sRoot, wrapped in an object of that name.</summary>
    Public Function ToJson(ByVal sRoot As String) As String
        If m_Element Is Nothing Then Return ""
        ' With no root name, the root object is omitted from the JSON, so only the content
        ' appears.
        If Len(sRoot) = 0 Then Return Newtonsoft.Json.JsonConvert.SerializeXmlNode(m_Element, Newtonsoft.Json.Formatting.None, True)
        ' A copy renamed to sRoot becomes the outer object; this packet is not renamed.
        Return Newtonsoft.Json.JsonConvert.SerializeXmlNode(Clone(sRoot).m_Element, Newtonsoft.Json.Formatting.None, False)
    End Function
    ''' <summary>
    ''' The packet ("Packet") that JSON text describes: a list under name N gives N1, N2, ...; a list
    ''' in a list gives #1, #2, ... An invalid packet when the text is not JSON.
    ''' </summary>
    Public Shared Function FromJson(ByVal sJson As String) As dbPacket
        Dim t As Newtonsoft.Json.Linq.JToken
        Try
            t = Newtonsoft.Json.Linq.JToken.Parse(sJson)
        Catch ex As Newtonsoft.Json.JsonException
            ' Text that is not JSON gives an invalid packet instead of an exception.
            Return New dbPacket(CType(Nothing, XmlElement))
        End Try
        Dim x As New dbPacket("Packet")
        ' A scalar at the top level becomes the text of the "Packet" root itself.
        x.AddJson("", t)
        Return x
    End Function

    Private Sub AddJson(ByVal sPath As String, ByVal t As Newtonsoft.Json.Linq.JToken)
        ' Prefix for child paths; "" at the root, so no leading backslash is added.
        Dim sIn As String = If(Len(sPath) = 0, "", sPath & "\")
        Select Case t.Type
            Case Newtonsoft.Json.Linq.JTokenType.Object
                ' Creates the element even for an empty object, so {} still leaves the name
                ' present.
                FindElement(sPath, True)
                For Each p As Newtonsoft.Json.Linq.JProperty In CType(t, Newtonsoft.Json.Linq.JObject).Properties()
                    If p.Value.Type = Newtonsoft.Json.Linq.JTokenType.Array Then
                        Dim i As Integer = 0
                        For Each a As Newtonsoft.Json.Linq.JToken In p.Value
                            i += 1
                            ' {"tel":["1","2"]} gives sibling values tel1="1" and tel2="2"; an
                            ' empty array adds no element at all.
                            AddJson(sIn & p.Name & i, a)
                        Next
                    Else
                        AddJson(sIn & p.Name, p.Value)
                    End If
                Next
            Case Newtonsoft.Json.Linq.JTokenType.Array
                Dim i As Integer = 0
                For Each a As Newtonsoft.Json.Linq.JToken In t
                    i += 1
                    ' Items of a nested or top-level array are created as new escaped "#n"
                    ' elements and are read back by position with "#n".
                    AddJson(sIn & "#" & i, a)
                Next
            Case Newtonsoft.Json.Linq.JTokenType.Null
                ' null leaves an empty element, which reads as the default.
                FindElement(sPath, True)
            Case Else
                ' Invariant culture keeps numbers stable: 1.5 is stored as "1.5" under any
                ' culture.
                FindElement(sPath, True).InnerText = CType(t, Newtonsoft.Json.Linq.JValue).ToString(Globalization.CultureInfo.InvariantCulture)
        End Select
    End Sub
#End Region

#Region "Display and compare"
    ''' <summary>The value shown by ToString, so packets can be list items.</summary>
    Public Property ToStringName As String
        Get
            Return m_ToStringName
        End Get
        Set(ByVal value As String)
            m_ToStringName = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        ' A missing field shows as "", so a list shows an empty item.
        If Len(m_ToStringName) > 0 Then Return CStr(Value(m_ToStringName))
        Return OuterXml
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If Not TypeOf obj Is dbPacket Then Return False
        ' Equality is by exact XML text: names, case, order, attributes and text must all match,
        ' and ToStringName is ignored.
        Return OuterXml = CType(obj, dbPacket).OuterXml
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' The hash matches Equals but is recomputed from the XML, so editing a packet used as a
        ' dictionary key changes its hash.
        Return OuterXml.GetHashCode()
    End Function
#End Region
End Class
