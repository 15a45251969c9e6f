' Helpers over the System.Xml DOM for writing and reading attributes, finding and adding nodes,
' and copying element trees. Every typed SaveAttribute overload turns its value into text and
' passes it to the four-argument string overload. That overload skips empty text unless
' pbAlwaysAdd is set. Nullable and Nothing-valued overloads write nothing when there is no value,
' and GetAttribute then returns its default. CopyChildNodes recurses through CopyAttributes to
' rebuild element structure under another node. StripInvalidChars filters text down to characters
' that XML 1.0 allows.
Imports System
Imports System.Text
Imports System.Xml

Public Class XMLUtil

	''' <summary>
	''' Non-nullable numbers never format as empty, so these overloads always write the attribute.
	''' </summary>
	Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Int64)
		SaveAttribute(poNode, psName, psValue.ToString, False)
	End Sub

	''' <summary>
	''' When the value is absent, no attribute is written, so a later GetAttribute returns the
	''' caller's default.
	''' </summary>
	Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Int64?)
		If psValue.HasValue Then SaveAttribute(poNode, psName, psValue.Value.ToString, False)
	End Sub

	''' <summary>
	''' Unsigned overloads are marked non-CLS-compliant because unsigned types are outside the CLS.
	''' </summary>
	<CLSCompliant(False)> _
	Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As UInt64)
		SaveAttribute(poNode, psName, psValue.ToString, False)
	End Sub

	<CLSCompliant(False)> _
	Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As UInt64?)
		If psValue.HasValue Then SaveAttribute(poNode, psName, psValue.Value.ToString, False)
	End Sub


	Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Int32)
		SaveAttribute(poNode, psName, psValue.ToString, False)
	End Sub

	Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Int32?)
		If psValue.HasValue Then SaveAttribute(poNode, psName, psValue.Value.ToString, False)
	End Sub

	<CLSCompliant(False)> _
	Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As UInt32)
		SaveAttribute(poNode, psName, psValue.ToString, False)
	End Sub

	<CLSCompliant(False)> _
	Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As UInt32?)
		If psValue.HasValue Then SaveAttribute(poNode, psName, psValue.Value.ToString, False)
	End Sub


	Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Int16)
		SaveAttribute(poNode, psName, psValue.ToString, False)
	End Sub

	Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Int16?)
		If psValue.HasValue Then SaveAttribute(poNode, psName, psValue.Value.ToString, False)
	End Sub

	<CLSCompliant(False)> _
	Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As UInt16)
		SaveAttribute(poNode, psName, psValue.ToString, False)
	End Sub

	<CLSCompliant(False)> _
	Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As UInt16?)
		If psValue.HasValue Then SaveAttribute(poNode, psName, psValue.Value.ToString, False)
	End Sub


	Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Byte)
		SaveAttribute(poNode, psName, psValue.ToString, False)
	End Sub

	Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Byte?)
		If psValue.HasValue Then SaveAttribute(poNode, psName, psValue.Value.ToString, False)
	End Sub

	Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Char)
		SaveAttribute(poNode, psName, psValue.ToString, False)
	End Sub

	Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Char?)
		If psValue.HasValue Then SaveAttribute(poNode, psName, psValue.Value.ToString, False)
	End Sub


	''' <summary>
	''' Floating and Decimal ToString use the current culture, so 1.5 can be written as "1,5";
	''' readers must parse with the same culture.
	''' </summary>
	Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Double)
		SaveAttribute(poNode, psName, psValue.ToString, False)
	End Sub

	Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Double?)
		If psValue.HasValue Then SaveAttribute(poNode, psName, psValue.Value.ToString, False)
	End Sub

	Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Single)
		SaveAttribute(poNode, psName, psValue.ToString, False)
	End Sub

	Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Single?)
		If psValue.HasValue Then SaveAttribute(poNode, psName, psValue.Value.ToString, False)
	End Sub

	Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Decimal)
		SaveAttribute(poNode, psName, psValue.ToString, False)
	End Sub

	Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Decimal?)
		If psValue.HasValue Then SaveAttribute(poNode, psName, psValue.Value.ToString, False)
	End Sub


	''' <summary>
	''' The "o" round-trip pattern writes the date, the time to seven fractional digits, and any
	''' offset implied by the value's Kind.
	''' </summary>
	Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Date)
		SaveAttribute(poNode, psName, String.Format("{0:o}", psValue), False)
	End Sub

	Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Date?)
		If psValue.HasValue Then SaveAttribute(poNode, psName, String.Format("{0:o}", psValue.Value), False)
	End Sub


	''' <summary>
	''' Bytes become hyphen-separated hex pairs: {&amp;H1, &amp;HAB} gives "01-AB". An empty array
	''' gives "", which the final overload skips.
	''' </summary>
	Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue() As Byte)
		If Not psValue Is Nothing Then SaveAttribute(poNode, psName, BitConverter.ToString(psValue), False)
	End Sub

	''' <summary>
	''' Nothing is skipped here, and an empty string is skipped by the four-argument overload.
	''' </summary>
	Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As String)
		If Not psValue Is Nothing Then SaveAttribute(poNode, psName, psValue, False)
	End Sub

	''' <summary>
	''' Every overload ends here; pbAlwaysAdd True writes the attribute even for empty or Nothing
	''' text.
	''' </summary>
	Public Overloads Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As String, ByVal pbAlwaysAdd As Boolean)
		If (String.IsNullOrEmpty(psValue) = False) OrElse pbAlwaysAdd Then
			' poNode must be an element in a document: OwnerDocument creates the attribute, and
			' only elements carry an Attributes collection.
			Dim loAttribute As XmlAttribute = poNode.OwnerDocument.CreateAttribute(psName)
			loAttribute.Value = psValue
			' Appending a name already present removes the old attribute and adds the new one at
			' the end, so repeated saves overwrite.
			poNode.Attributes.Append(loAttribute)
		End If
	End Sub 'SaveAttribute()

	''' <summary>
	''' Returns the stored text even when it is empty. psDefault comes back only when the node is
	''' Nothing, the attribute is absent, or the lookup throws.
	''' </summary>
	Public Shared Function GetAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psDefault As String) As String
		Try
			If Not poNode Is Nothing AndAlso Not poNode.Attributes(psName) Is Nothing Then
				Return poNode.Attributes(psName).Value
			Else
				Return psDefault
			End If
		Catch ex As Exception
			' A node without an attributes collection, such as a text node, throws on the lookup
			' and yields psDefault here.
			Return psDefault
		End Try
	End Function 'GetAttribute()

	''' <summary>
	''' Formats an XML string by adding carriage returns and tabs to it.  Used to make data files readable, both XML and JSC (which is often formatted by the XML serialization logic).
	''' </summary>
	Public Shared Function FormatXML(ByVal psXML As String) As String

		'return the XML with CR + LF + Tab after each ">" character, then get rid of the tab before each closing tag.
		Return psXML.Replace(">", ">" & ControlChars.CrLf & ControlChars.Tab).Replace(ControlChars.Tab & "</", "</")

	End Function 'FormatXML()

	''' <summary>
	''' Returns the first match in document order, with psXPath evaluated relative to poNode. Every
	''' selected node is cast to XmlElement, so psXPath must select elements only.
	''' </summary>
	Public Shared Function GetNodeByID(ByVal poNode As XmlNode, ByVal psXPath As String, ByVal psID As String) As XmlNode
		Dim loMatchingNodes As XmlNodeList = poNode.SelectNodes(psXPath)

		For Each loMatchingNode As XmlElement In loMatchingNodes
			' GetAttribute gives "" for a missing id, so a psID of "" matches the first element
			' that has no id.
			If loMatchingNode.GetAttribute("id") = psID Then
				Return loMatchingNode
			End If
		Next

		Return Nothing
	End Function 'GetNodeByID

	''' <summary>
	''' Returns the first node psXPath selects under poNode, or Nothing when none is selected.
	''' </summary>
	Public Shared Function GetNodeByName(ByVal poNode As XmlNode, ByVal psXPath As String) As XmlNode
		Dim loMatchingNodes As XmlNodeList = poNode.SelectNodes(psXPath)
		If Not loMatchingNodes Is Nothing AndAlso loMatchingNodes.Count > 0 Then
			Return loMatchingNodes(0)
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' poDoc must own poNode, or AppendChild rejects the new element; the element has no namespace
	''' and becomes poNode's last child.
	''' </summary>
	Public Shared Function AddTextNode(ByVal poDoc As XmlDocument, ByVal poNode As XmlNode, ByVal psName As String, ByVal psText As String) As XmlNode

		Dim loNode As XmlNode = poDoc.CreateNode(XmlNodeType.Element, psName, "")

		' InnerText escapes markup, so "<b>" is stored as text, not as a child element.
		loNode.InnerText = psText

		poNode.AppendChild(loNode)

		Return loNode

	End Function 'AddTextNode()

	' implements valid ranges according to the specification for XML 1.0, as found at the following URL:
	'	http://www.w3.org/TR/REC-xml/#charsets
	Public Shared Function StripInvalidChars(ByVal input As String) As String

		' Keeps only characters in the XML 1.0 ranges: "a" & ChrW(0) & "b" gives "ab". Input must
		' not be Nothing.
		Dim output As New StringBuilder()
		Dim i As Integer
		Dim charCode As Integer

		For i = 0 To input.Length - 1

			' characters above &HFFFF arrive as a surrogate pair and are valid
			If Char.IsSurrogatePair(input, i) Then
				output.Append(input, i, 2)
				' Skipping the low half here, plus the loop's own step, moves past the whole pair.
				i += 1
				Continue For
			End If

			' An unpaired surrogate (&HD800 to &HDFFF), &HFFFE and &HFFFF fall outside every range
			' below and are dropped.
			charCode = AscW(input.Chars(i))

			If charCode = &H9 OrElse charCode = &HA OrElse charCode = &HD OrElse _
			   (charCode >= &H20 AndAlso charCode <= &HD7FF) OrElse _
			   (charCode >= &HE000 AndAlso charCode <= &HFFFD) OrElse _
			   (charCode >= &H10000 AndAlso charCode <= &H10FFFF) Then

				output.Append(input.Chars(i))

			End If

		Next

		Return output.ToString()

	End Function

	''' <summary>
	''' Copies by name through the string SaveAttribute, so attributes with an empty value are not
	''' copied, and a same-named destination attribute is replaced.
	''' </summary>
	Public Shared Sub CopyAttributes(ByVal poSourceNode As XmlNode, ByVal poDestinationNode As XmlNode)

		Dim loAttribute As XmlAttribute

		For Each loAttribute In poSourceNode.Attributes

			XMLUtil.SaveAttribute(poDestinationNode, loAttribute.Name, loAttribute.Value)

		Next

	End Sub

	''' <summary>
	''' Every element child is recreated as a namespace-less element with the same name; other
	''' child nodes such as text are skipped. Node values are not copied. poDestinationNode must have an OwnerDocument.
	''' </summary>
	Public Shared Sub CopyChildNodes(ByVal poSourceNode As XmlNode, ByVal poDestinationNode As XmlNode)

		Dim loChildNode As XmlNode
		Dim loNewChildNode As XmlNode

		If Not poSourceNode.ChildNodes Is Nothing Then

			For Each loChildNode In poSourceNode.ChildNodes
				If loChildNode.NodeType <> XmlNodeType.Element Then Continue For
				loNewChildNode = poDestinationNode.OwnerDocument.CreateNode(XmlNodeType.Element, loChildNode.Name, "")

				' Attributes and descendants are filled in on the still-detached copy, depth
				' first, so each subtree is attached with a single append.
				XMLUtil.CopyAttributes(loChildNode, loNewChildNode)
				XMLUtil.CopyChildNodes(loChildNode, loNewChildNode)

				poDestinationNode.AppendChild(loNewChildNode)
			Next

		End If

	End Sub

End Class
