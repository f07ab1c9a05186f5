Imports System.Globalization
Imports System.Text

Namespace SyveLor
Public Class clsXML

    ' XML Parser Class'
    '------------------'

    ' at module level '
    Private XMLPointer As Integer = 1
    ''' <summary>
    ''' Lower-case copy of XMLString used for case-insensitive searching. ExtractTag finds positions
    ''' in this copy and then slices XMLString at the same offsets, so the returned content keeps
    ''' its original case.
    ''' </summary>
    Private XMLLower As String = ""
    Private XMLLoweredLength As Integer = 0
    ''' <summary>
    ''' Tells ExtractTag that XMLLower is current. Without it the whole string would be lowered
    ''' again on every Extract call.
    ''' </summary>
    Private XMLLowered As Boolean = False
    ''' <summary>
    ''' Output buffer for every Append, section and header call. Nothing in this class clears it, so
    ''' each call adds to the same document.
    ''' </summary>
    Private ReadOnly XMLRM As New StringBuilder
    ''' <summary>
    ''' Current nesting depth of the output. XMLIndent uses it, and XMLSectionStart and
    ''' XMLSectionEnd move it up and down.
    ''' </summary>
    Private XMLLevel As Integer = 0
    Private XMLString As String = ""
    ''' <summary>
    ''' Boundary tag, stored as "&lt;name&gt;" in lower case. XMLExtractUntilPOS is its 1-based
    ''' position once it has been looked up, and 0 means it has not been looked up yet.
    ''' </summary>
    Private XMLExtractUntil As String = ""
    Private XMLExtractUntilPOS As Integer = 0
    ''' <summary>
    ''' Written after each emitted line. The XML setter also strips it from incoming text, so input
    ''' and output should use the same terminator.
    ''' </summary>
    Private XMLTerminator As String = vbLf
    Private XMLIndentChar As Char = vbTab
    Private blnEmitSmall As Boolean
    Private blnEmitBlankTags As Boolean


    ' used internally to limit sys resource effort'
    Private XPString As String = ""
    ''' <summary>
    ''' Scratch fields that XPVar reuses to hold the value it converts and returns.
    ''' </summary>
    Private XPShort As Short = 0
    Private XPInteger As Integer = 0
    Private XPLong As Long = 0
    Private XPDate As DateTime
    Private XPBoolean As Boolean
    Private XPSingle As Single = 0
    Private XPDouble As Double = 0

    ''' <summary>
    ''' When True, Append leaves escaped strings as they are and skips the UEncode step.
    ''' </summary>
    Public DontEncode As Boolean

    ''' <summary>
    ''' Key characters that XOREncryption and XORDecryption cycle through one by one.
    ''' </summary>
    Private ReadOnly CodeKey As String = "CODE_KEY_PLACEHOLDER"


    ''' <summary>
    ''' Setting this to True also empties the terminator, and XMLIndent then returns nothing, so the
    ''' output becomes a single line. Any LineTerminator assigned before this setter runs is
    ''' overwritten by it.
    ''' </summary>
    Public Shadows Property EmitSmall() As Boolean
        Get
            Return blnEmitSmall
        End Get
        Set(value As Boolean)
            blnEmitSmall = value
            If blnEmitSmall Then
                XMLTerminator = ""
            Else
                XMLTerminator = vbLf
            End If
        End Set
    End Property

    ''' <summary>
    ''' When True, empty strings, empty passwords and values of unhandled types are written as
    ''' self-closing "&lt;Name/&gt;" tags instead of being left out.
    ''' </summary>
    Public Shadows Property EmitBlankTags() As Boolean
        Get
            Return blnEmitBlankTags
        End Get
        Set(value As Boolean)
            blnEmitBlankTags = value
        End Set
    End Property

    Public Shadows Property LineTerminator() As String
        Get
            Return XMLTerminator
        End Get
        Set(value As String)
            XMLTerminator = value
        End Set
    End Property

    Public Shadows Property IndentChar() As Char
        Get
            Return XMLIndentChar
        End Get
        Set(value As Char)
            XMLIndentChar = value
        End Set
    End Property

    ''' <summary>
    ''' Loads a document to read. Tabs and the current terminator are removed and the ends are
    ''' trimmed, so with vbLf "&lt;a&gt;" vbLf vbTab "&lt;b&gt;1&lt;/b&gt;" vbLf "&lt;/a&gt;"
    ''' becomes "&lt;a&gt;&lt;b&gt;1&lt;/b&gt;&lt;/a&gt;". Set LineTerminator before assigning if
    ''' the input uses a different line ending.
    ''' </summary>
    Public Shadows Property XML() As String
        Get
            Return XMLString
        End Get
        Set(value As String)
            If value IsNot Nothing Then
                If value.Length > 0 Then
                    XMLString = value
                    XMLString = Replace(XMLString, vbTab, "")
                    XMLString = Replace(XMLString, XMLTerminator, "")
                    XMLString = XMLString.Trim
                Else
                    XMLString = ""
                End If
            Else
                XMLString = ""
            End If
            ' Resetting the parse state makes the next ExtractTag lower the new text again and
            ' search from the start. ExtractUntil's tag is kept, but its position is looked up
            ' again.
            XMLLowered = False
            XMLLower = Nothing
            XMLLevel = 0
            XMLPointer = 1
            XMLExtractUntilPOS = 0
        End Set
    End Property

    ''' <summary>
    ''' Returns everything built so far. The buffer stays as it is, so a second call returns the
    ''' same text plus any later appends.
    ''' </summary>
    Public Function GetXML() As String
        On Error Resume Next
        Return XMLRM.ToString
    End Function

    ''' <summary>
    ''' A name such as "Items" is stored as "&lt;items&gt;". Clearing the position makes ExtractTag
    ''' search for the boundary again on its next call.
    ''' </summary>
    Public Shadows Property ExtractUntil() As String
        Get
            Return XMLExtractUntil
        End Get
        Set(value As String)
            If value.Length > 0 Then
                XMLExtractUntil = "<" & value.ToLower & ">"
            Else
                XMLExtractUntil = ""
            End If
            XMLExtractUntilPOS = 0
        End Set
    End Property

    ''' <summary>
    ''' Returns True only when the element has non-empty content. A missing, empty or self-closing
    ''' element gives "" and False. IsXML returns nested markup raw, without entity decoding.
    ''' IsPassword decrypts values that carry the "enc:" prefix.
    ''' </summary>
    Shadows Function Extract(ByRef Var As String, Element As String, Optional IsXML As Boolean = False, Optional IsPassword As Boolean = False) As Boolean
        Extract = False
        Try
            Dim strTemp As String = ExtractTag(Element, IsPassword)
            If strTemp.Length > 0 Then
                If Not IsXML Then
                    strTemp = EntityDecodeString(strTemp)
                End If
                Var = strTemp
                Extract = True
            Else
                Var = ""
                Extract = False
            End If
        Catch
            SystemError("clsXML.Extract", "")
            Var = ""
            Extract = False
        End Try
    End Function

    ''' <summary>
    ''' Text that starts with Chr(2) came from UEncode and is unpacked by UDecode; other text goes
    ''' through the XMLDecode extension. The entity replacements then reverse Append's escaping, and
    ''' "&amp;amp;" is replaced last so that "&amp;amp;lt;" comes out as "&amp;lt;" and not "&lt;".
    ''' </summary>
    Private Function EntityDecodeString(Data As String) As String
        Try
            If Asc(Mid(Data, 1, 1)) = 2 Then
                Data = UDecode(Data)
            Else
                Data = Data.XMLDecode
            End If
            If Data.Contains("&") Then
                Data = Data.Replace("&apos;", "'")
                Data = Data.Replace("&quot;", Chr(34))
                Data = Data.Replace("&lt;", "<")
                Data = Data.Replace("&gt;", ">")
                Data = Data.Replace("&amp;", "&")
            End If
            If Data.Contains("&#") Then
                Data = Data.Replace("&#xD;", vbCr)
                Data = Data.Replace("&#xA;", vbLf)
                Data = Data.Replace("&#x9;", vbTab)
                Data = Data.Replace("&#1A;", Chr(26))
            End If
            Return Data
        Catch
            Return Data
        End Try
    End Function

    ''' <summary>
    ''' Conversion is left to the IntFromString extension. Any exception gives 0 and False, the same
    ''' as a missing element.
    ''' </summary>
    Shadows Function Extract(ByRef Var As Integer, Element As String) As Boolean
        Extract = False
        Try
            Dim strTemp As String = ExtractTag(Element)
            If strTemp.Length > 0 Then
                Var = strTemp.IntFromString
                Extract = True
            Else
                Var = 0
                Extract = False
            End If
        Catch
            Var = 0
            Extract = False
        End Try
    End Function

    Shadows Function Extract(ByRef Var As Single, Element As String) As Boolean
        Extract = False
        Try
            Dim str As String = ExtractTag(Element)
            If str.Length > 0 Then
                Var = str.SngFromString
                Extract = True
            Else
                Var = 0
                Extract = False
            End If
        Catch
            Var = 0
            Extract = False
        End Try
    End Function

    Shadows Function Extract(ByRef Var As Double, Element As String) As Boolean
        Extract = False
        Try
            Dim str As String = ExtractTag(Element)
            If str.Length > 0 Then
                Var = str.DblFromString
                Extract = True
            Else
                Var = 0
                Extract = False
            End If
        Catch
            Var = 0
            Extract = False
        End Try
    End Function

    Shadows Function Extract(ByRef Var As Boolean, Element As String) As Boolean
        Extract = False
        Try
            Dim str As String = ExtractTag(Element)
            If str.Length > 0 Then
                Var = str.BoolFromString
                Extract = True
            Else
                Var = False
                Extract = False
            End If
        Catch
            Var = False
            Extract = False
        End Try
    End Function

    ''' <summary>
    ''' Invariant formats are tried in order: the "T" form, the space form that Append writes, and
    ''' date-only. After that comes a culture-dependent TryParse. If none of them parses, or the
    ''' element is missing, the result is DateTime.MinValue and False.
    ''' </summary>
    Shadows Function Extract(ByRef Var As DateTime, Element As String) As Boolean
        Extract = False
        Try
            Dim str As String = ExtractTag(Element)
            If str.Length > 0 Then
                If DateTime.TryParseExact(str, "yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, XPDate) Then
                    Var = XPDate
                    Return True
                ElseIf DateTime.TryParseExact(str, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, XPDate) Then
                    Var = XPDate
                    Return True
                ElseIf DateTime.TryParseExact(str, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, XPDate) Then
                    Var = XPDate
                    Return True
                ElseIf DateTime.TryParse(str, XPDate) Then
                    Var = XPDate
                    Return True
                Else
                    Var = DateTime.MinValue
                    Return False
                End If
            Else
                Var = DateTime.MinValue
                Return False
            End If
        Catch
            Var = DateTime.MinValue
            Return False
        End Try
    End Function


    ''' <summary>
    ''' The conversion depends on the runtime type Var already holds, so the caller has to give Var
    ''' a value of the wanted type first. VarType of Nothing is Object, so an unset Var is returned
    ''' as a decoded string. If XPVar throws, Var is left unchanged and the result is False.
    ''' </summary>
    Shadows Function Extract(ByRef Var As Object, Element As String, Optional IsXML As Boolean = False, Optional IsPassword As Boolean = False) As Boolean
        Extract = False
        Try
            Dim str As String = ExtractTag(Element, IsPassword)
            If str.Length > 0 Then
                If Not IsXML Then
                    Var = XPVar(Var, str)
                Else
                    Var = str
                End If
                Extract = True
            Else
                Var = NullVar(Var)
                Extract = False
            End If
        Catch
            SystemError("XML.Extract", "")
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Searches forward from XMLPointer for "&lt;el&gt;", "&lt;el/&gt;" and "&lt;el /&gt;", without
    ''' regard to case. A self-closing form found before the open tag is consumed and gives "".
    ''' </summary>
    Private Function ExtractTag(Element As String, Optional IsPassword As Boolean = False) As String
        Try
            If Not XMLLowered Then
                XMLLower = XMLString.ToLower    ' this only has to be done once'
                XMLLoweredLength = XMLLower.Length
                XMLLowered = True
            End If
            ' The boundary is searched for once, from the start of the whole document. If it is
            ' not found, it is cleared so that no limit applies.
            If XMLExtractUntil.Length > 0 And XMLExtractUntilPOS = 0 Then
                XMLExtractUntilPOS = InStr(1, XMLLower, XMLExtractUntil)
                If XMLExtractUntilPOS = 0 Then
                    XMLExtractUntil = ""
                End If
            End If
            ' Once the pointer has reached the end, every further request returns "".
            If XMLPointer >= XMLLoweredLength Then Return ""
            Dim L As Integer = 0
            Dim R As Integer
            Dim strSUB As String
            Element = Element.ToLower
            L = InStr(XMLPointer, XMLLower, "<" & Element & ">")
            Dim B As Integer = InStr(XMLPointer, XMLLower, "<" & Element & "/>")
            ' For "ab", the tag "<ab/>" is 5 characters long, so B+2+3 is the first position after
            ' it. If the open tag comes first, the self-closing one is left for a later call.
            If B > 0 And (L = 0 Or B < L) Then
                XMLPointer = B + Element.Length + 3
                Return ""
            End If
            ' The spaced form is looked for only when no open tag exists anywhere ahead. Its extra
            ' space explains the +4.
            If L = 0 Then
                L = InStr(XMLPointer, XMLLower, "<" & Element & " />")
                If L > 0 Then
                    XMLPointer = L + Element.Length + 4
                    Return ""
                End If
            End If

            ' An open tag past the boundary counts as not found, and the pointer does not move.
            If XMLExtractUntilPOS > 0 And L > XMLExtractUntilPOS Then
                L = 0
            End If

            If L > 0 Then
                ' For "ab" opening at L=5, the content starts at 5+2+2=9 and is R-9 characters
                ' long. The pointer then moves to R+5, just past "</ab>".
                R = InStr(L + 1, XMLLower, "</" & Element & ">")
                If R > 0 Then
                    strSUB = Mid(XMLString, L + Element.Length + 2, R - (L + Element.Length + 2))
                    XMLPointer = R + Element.Length + 3
                Else
                    Return ""
                End If
            Else
                Return ""
            End If
            ' AppendPassword writes the "enc:" prefix. Here it is stripped and the rest is
            ' decrypted. Values without the prefix are returned as they are.
            If IsPassword Then
                If Mid(strSUB, 1, 4) = "enc:" Then
                    Return XORDecryption(Mid(strSUB, 5))
                Else
                    Return strSUB
                End If
            Else
                Return strSUB
            End If
        Catch
            SystemError("XML.ExtractTag", "")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Strings are unpacked by UDecode and then have their entities reversed. Numeric cases rely on
    ''' implicit conversion from the string, so text that is not numeric throws. The error is
    ''' reported and thrown again, and Extract catches it and returns False.
    ''' </summary>
    Private Function XPVar(ByRef Var As Object, Data As String) As Object
        ' Extracted Variable'
        Try
            Select Case VarType(Var)
                Case VariantType.String
                    XPString = Data
                    If XPString.Length > 0 Then
                        XPString = UDecode(XPString)
                        If InStr(1, XPString, "&") > 0 Then
                            XPString = Replace(XPString, "&apos;", "'")
                            XPString = Replace(XPString, "&quot;", Chr(34))
                            XPString = Replace(XPString, "&lt;", "<")
                            XPString = Replace(XPString, "&gt;", ">")
                            XPString = Replace(XPString, "&amp;", "&")
                        End If
                        If InStr(1, XPString, "#") > 0 Then
                            XPString = Replace(XPString, "&#xD;", vbCr)
                            XPString = Replace(XPString, "&#xA;", vbLf)
                            XPString = Replace(XPString, "&#x9;", vbTab)
                            XPString = Replace(XPString, "&#1A;", Chr(26))
                        End If
                        XPString = Replace(XPString, "&amp;", "&")
                    End If
                    Return XPString
                Case VariantType.Short
                    XPShort = Data
                    Return XPShort
                Case VariantType.Integer
                    XPInteger = Data
                    Return XPInteger
                Case VariantType.Long
                    XPLong = Data
                    Return XPLong
                Case VariantType.Single
                    XPSingle = Data
                    Return XPSingle
                Case VariantType.Double
                    XPDouble = Data
                    Return XPDouble
                ' If TryParse fails, DateValue gets the text and throws when it cannot read it,
                ' which leads to the rethrow above.
                Case VariantType.Date
                    If Not DateTime.TryParse(Data, XPDate) Then
                        XPDate = DateValue(Data)
                    End If
                    Return XPDate
                Case VariantType.Boolean
                    XPBoolean = BoolFromString(Data)
                    Return XPBoolean
                ' Other types get entity decoding only, with no UDecode step, so text marked with
                ' Chr(2) keeps its hex form.
                Case Else
                    XPString = Data
                    If XPString.Length > 0 Then
                        XPString = Replace(XPString, "&apos;", "'")
                        XPString = Replace(XPString, "&quot;", Chr(34))
                        XPString = Replace(XPString, "&lt;", "<")
                        XPString = Replace(XPString, "&gt;", ">")
                        XPString = Replace(XPString, "&#xD;", vbCr)
                        XPString = Replace(XPString, "&#xA;", vbLf)
                        XPString = Replace(XPString, "&#x9;", vbTab)
                        XPString = Replace(XPString, "&amp;", "&")
                    End If
                    Return XPString
            End Select
        Catch
            SystemError("clsXML.XPVar", "")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Matching ignores case: "y", "yes" and "true" give True; "n", "no" and "false" give False.
    ''' Anything else goes through CBool, so "1" gives True and "0" gives False, and text it cannot
    ''' read gives False through the Catch.
    ''' </summary>
    Private Function BoolFromString(value As String) As Boolean
        Try
            If value.Length > 0 Then
                Select Case LCase(value)
                    Case Is = "y", "yes", "true"
                        Return True
                    Case Is = "n", "no", "false"
                        Return False
                    Case Else
                        Return CBool(value)
                End Select
            Else
                Return False
            End If
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Gives the empty value for Var's current type, so a missing element still leaves Var with its
    ''' original type.
    ''' </summary>
    Private Function NullVar(ByRef Var As Object) As Object
        On Error Resume Next
        ' Returns a 'Nothing' Variable'
        Select Case VarType(Var)
            Case VariantType.String
                Return ""
            Case VariantType.Short, VariantType.Integer, VariantType.Single, VariantType.Double, VariantType.Currency, VariantType.Decimal, VariantType.Long
                Return 0
            Case VariantType.Date
                Return DateTime.MinValue
            Case VariantType.Boolean
                Return False
            Case Else
                Return ""
        End Select
    End Function

#Region "Build XML"

    ''' <summary>
    ''' Values of other types leave strData empty, so they are either skipped or written as blank
    ''' tags. Name is written exactly as given.
    ''' </summary>
    Shadows Sub Append(Data As Object, Name As String)
        Try
            Dim strData As String = ""
            If Data Is Nothing Then Data = ""
            Select Case VarType(Data)
                Case VariantType.String
                    If CStr(Data).Length = 0 Then
                        ' Empty string with blank tags turned on: strData stays empty, and the
                        ' code below writes "<Name/>".
                        If blnEmitBlankTags Then

                        Else
                            Exit Sub
                        End If
                    Else
                        ' "&" is escaped first so that the entities added after it are not escaped
                        ' a second time. For example, "a<b" becomes "a&lt;b", not "a&amp;lt;b".
                        ' Control characters become character references that EntityDecodeString
                        ' turns back into the characters.
                        strData = Replace(Data.ToString, "&", "&amp;")
                        strData = Replace(strData, "'", "&apos;")
                        strData = Replace(strData, Chr(34), "&quot;")
                        strData = Replace(strData, "<", "&lt;")
                        strData = Replace(strData, ">", "&gt;")
                        strData = Replace(strData, vbTab, "&#x9;")
                        strData = Replace(strData, vbCr, "&#xD;")
                        strData = Replace(strData, vbLf, "&#xA;")
                        strData = Replace(strData, Chr(26), "&#1A;")
                        If Not DontEncode Then
                            strData = UEncode(strData)
                        End If
                    End If
                Case VariantType.Date
                    ' This format matches the second pattern that the DateTime Extract tries.
                    strData = Format(Data, "yyyy-MM-dd HH:mm:ss")
                Case VariantType.Short, VariantType.Integer, VariantType.Single, VariantType.Double, VariantType.Currency, VariantType.Decimal, VariantType.Long
                    If Not IsNumeric(Data) Then
                        Exit Sub
                    Else
                        ' Invariant culture keeps "." as the decimal separator whatever the
                        ' machine's settings.
                        strData = Convert.ToString(Data, CultureInfo.InvariantCulture)
                    End If
                Case VariantType.Boolean
                    If CBool(Data) Then
                        strData = "true"
                    Else
                        strData = "false"
                    End If
            End Select
            If strData.Length > 0 Then
                XMLRM.Append(XMLIndent() & "<" & Name & ">" & strData & "</" & Name & ">" & XMLTerminator)
            Else
                If blnEmitBlankTags Then XMLRM.Append(XMLIndent() & "<" & Name & "/>" & XMLTerminator)
            End If
        Catch
            SystemError("XML.Append", "")
        End Try
    End Sub


    ''' <summary>
    ''' Each character is XORed with the key and written as two hex digits after "enc:". A result of
    ''' 10 gives Hex "A", which is padded to "0A".
    ''' </summary>
    Shadows Sub AppendPassword(Data As String, Name As String)
        Try
            If Data Is Nothing Then Data = ""
            If Data.Length > 0 Then
                XMLRM.Append(XMLIndent() & "<" & Name & ">enc:" & XOREncryption(Data) & "</" & Name & ">" & XMLTerminator)
            Else
                If blnEmitBlankTags Then XMLRM.Append(XMLIndent() & "<" & Name & "/>" & XMLTerminator)
            End If
        Catch
            SystemError("XML.AppendPassword", "")
        End Try
    End Sub

    ''' <summary>
    ''' Splits the fragment on LF, trims each line, drops the blank ones and indents the rest at the
    ''' current level. Passing SectionName wraps the fragment in that element, one level deeper. A
    ''' Nothing argument is set to "" through ByRef.
    ''' </summary>
    Shadows Sub AppendXML(ByRef XML As String, Optional SectionName As String = "")
        Try
            If XML Is Nothing Then XML = ""
            If XML.Length > 0 Then
                If SectionName.Length > 0 Then XMLSectionStart(SectionName)
                Dim s As String
                Dim strLine As String
                For Each strLine In Split(XML, vbLf)
                    s = strLine.Trim
                    If s.Length > 0 Then
                        XMLRM.Append(XMLIndent() & s & XMLTerminator)
                    End If
                Next
                If SectionName.Length > 0 Then XMLSectionEnd(SectionName)
            End If
        Catch
            SystemError("XML.AppendXML", "")
        End Try
    End Sub

    ''' <summary>
    ''' Appends at the current end of the buffer, so call it before anything else if the declaration
    ''' is to come first.
    ''' </summary>
    Public Sub XMLAddHeader()
        XMLRM.Append("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & " ?>" & XMLTerminator)
    End Sub

    ''' <summary>
    ''' One IndentChar per nesting level, or no indent at all when EmitSmall is on.
    ''' </summary>
    Private Function XMLIndent() As String
        If Not blnEmitSmall Then
            If XMLLevel > 0 Then
                Return New String(XMLIndentChar, XMLLevel)
            Else
                Return ""
            End If
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' The opening tag is written at the old level, and then the level is raised for the children.
    ''' Every call needs a matching XMLSectionEnd, and the names are not checked against each other.
    ''' </summary>
    Public Sub XMLSectionStart(Name As String)
        Try
            XMLRM.Append(XMLIndent() & "<" & Name & ">" & XMLTerminator)
            XMLLevel += 1
        Catch
            SystemError("XMLSectionStart", "")
        End Try
    End Sub

    Public Sub XMLSectionEnd(Name As String)
        Try
            ' The level is lowered before writing so that the closing tag lines up with its
            ' opening tag. It never goes below 0.
            If XMLLevel > 0 Then XMLLevel -= 1
            XMLRM.Append(XMLIndent() & "</" & Name & ">" & XMLTerminator)
        Catch
            SystemError("XMLSectionEnd", "")
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' If any character falls outside 0–255, the whole string becomes Chr(2) followed by four hex
    ''' digits per UTF-16 unit. For example, "A€" becomes Chr(2) &amp; "0041" &amp; "20AC". Strings
    ''' without such characters come back unchanged. It runs after entity escaping, so the escapes
    ''' are stored inside the hex.
    ''' </summary>
    Private Function UEncode(Text As String) As String
        Try
            Dim i As Integer
            Dim CharCode As Integer
            Dim strHex As String
            Dim UnicodeSignatureRequired As Boolean = False
            For i = 1 To Text.Length
                CharCode = AscW(Mid(Text, i, 1))
                If CharCode > 255 Or CharCode < 0 Then
                    UnicodeSignatureRequired = True
                    Exit For
                End If
            Next
            If UnicodeSignatureRequired Then
                Dim strRM As New StringBuilder
                For i = 1 To Text.Length
                    CharCode = AscW(Mid(Text, i, 1))
                    strHex = "0000" & Hex(CharCode)
                    strHex = Right(strHex, 4)
                    strRM.Append(strHex)
                Next
                Return Chr(2) & strRM.ToString
            Else
                Return Text
            End If
        Catch
            Return Text
        End Try
    End Function

    ''' <summary>
    ''' Reads four-digit hex groups after the Chr(2) marker, so "0041" gives 65, which is "A".
    ''' Groups that come to 0 are dropped. Text without the marker comes back unchanged.
    ''' </summary>
    Private Function UDecode(Text As String) As String
        Try
            If Text.Length > 0 Then
                If Asc(Mid(Text, 1, 1)) = 2 Then
                    Dim i As Integer
                    Dim CharCode As Integer
                    Dim Hex As String
                    Dim strRM As New StringBuilder
                    For i = 2 To Text.Length Step 4
                        Hex = Mid(Text, i, 4)
                        CharCode = CInt(Val("&h" & Hex))
                        If CharCode <> 0 Then
                            strRM.Append(ChrW(CharCode))
                        End If
                    Next
                    Return strRM.ToString
                Else
                    Return Text
                End If
            Else
                Return Text
            End If
        Catch
            Return Text
        End Try
    End Function

    ''' <summary>
    ''' Reads the text as pairs of hex digits and XORs each byte with a key character chosen by i
    ''' Mod key length plus 1. The input is returned unchanged if anything fails.
    ''' </summary>
    Private Function XORDecryption(DataIn As String) As String
        Try
            Dim i As Integer
            Dim s As String = ""
            Dim c As Integer
            For i = 1 To CInt(DataIn.Length / 2)
                c = CInt(Val("&H" & Mid(DataIn, (2 * i) - 1, 2)))
                s = s & Chr(c Xor Asc(Mid(CodeKey, (i Mod CodeKey.Length) + 1, 1)))
            Next
            Return s
        Catch
            Return DataIn
        End Try
    End Function

    ''' <summary>
    ''' Picks key characters with the same i Mod length rule and pads each result to two hex digits,
    ''' so the output is always twice the input length.
    ''' </summary>
    Private Function XOREncryption(DataIn As String) As String
        Try
            Dim i As Integer
            Dim s As String = ""
            Dim c As Integer
            Dim strRM As String
            For i = 1 To DataIn.Length
                c = Asc(Mid(DataIn, i, 1)) Xor Asc(Mid(CodeKey, (i Mod CodeKey.Length) + 1, 1))
                strRM = Hex(c)
                If Len(strRM) = 1 Then strRM = "0" & strRM
                s = s & strRM
            Next
            Return s
        Catch
            Return DataIn
        End Try
    End Function

End Class
End Namespace
