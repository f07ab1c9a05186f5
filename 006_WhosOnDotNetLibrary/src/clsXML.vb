''' <summary>
''' Functions for handling XML data
''' </summary>
''' <remarks></remarks>
Public Class clsXML
    Private XMLPointer As Integer = 1
    Private XMLLower As String = ""
    Private XMLLoweredLength As Integer = 0
    Private XMLLowered As Boolean = False
    Private XMLRM As New Text.StringBuilder
    Private XMLRMInited As Boolean = False
    Private XMLLevel As Integer = 0
    Private XMLString As String = ""
    Private XMLExtractUntil As String = ""
    Private XMLExtractUntilPOS As Integer = 0
    Private XMLTerminator As String = vbLf
    Private XMLIndentChar As Char = vbTab
    Private blnEmitSmall As Boolean
    Private blnEmitBlankTags As Boolean
    Private XPString As String = ""
    Private XPShort As Int16 = 0
    Private XPInteger As Integer = 0
    Private XPLong As Long = 0
    Private XPDate As Date
    Private XPBoolean As Boolean
    Private XPSingle As Single = 0
    Private XPDouble As Double = 0
    Public DontEncode As Boolean
    Private CodeKey As String = "YOUR_XOR_KEY_HERE"


    ''' <summary>
    ''' Parse XML generation for smaller output. Strips line terminators and leading white space
    ''' </summary>
    Public Property EmitSmall() As Boolean
        Get
            Return blnEmitSmall
        End Get
        Set(value As Boolean)
            blnEmitSmall = value
            If value = True Then
                XMLTerminator = ""  'Remove terminator
            Else
                XMLTerminator = vbLf   'Use Linefeed
            End If
        End Set
    End Property

    ''' <summary>
    ''' Toggle emiting of blank XML Field Tags
    ''' </summary>
    Public Property EmitBlankTags() As Boolean
        Get
            Return blnEmitBlankTags
        End Get
        Set(value As Boolean)
            blnEmitBlankTags = value
        End Set
    End Property

    ''' <summary>
    ''' Get/Set Line Terminator for parsing
    ''' </summary>
    Public Property LineTerminator() As String
        Get
            Return XMLTerminator
        End Get
        Set(value As String)
            XMLTerminator = value
        End Set
    End Property

    ''' <summary>
    ''' Get/Set the character used for indenting
    ''' </summary>
    Public Property IndentChar() As Char
        Get
            Return XMLIndentChar
        End Get
        Set(value As Char)
            XMLIndentChar = value
        End Set
    End Property


    ''' <summary>
    ''' Get/Set XML String for parsing
    ''' </summary>
    Public Property XML() As String
        Get
            Return XMLString
        End Get
        Set(value As String)
            'Store the passed XML
            If value IsNot Nothing Then
                If value.Length > 0 Then   'Check that data exists
                    XMLString = value
                    XMLString = Replace(XMLString, vbTab, "") 'Strip all tabs
                    'Handle unix style new lines
                    XMLString = Replace(XMLString, XMLTerminator, "") 'Strip all terminators
                    XMLString = XMLString.Trim() 'Remove any leading or lagging spaces
                Else
                    XMLString = "" 'No data exists
                End If
            Else
                XMLString = "" 'No data exists
            End If
            XMLLowered = False
            XMLLower = Nothing
            XMLLevel = 0
            XMLPointer = 1
            XMLExtractUntilPOS = 0

        End Set
    End Property

    ''' <summary>
    ''' Function to return the current XML String
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetXML() As String
        On Error Resume Next
        GetXML = XMLRM.ToString
    End Function

    ''' <summary>
    ''' Set the value to extract data until reached
    ''' </summary>
    ''' <remarks>Used for large message bodies</remarks>
    Public Property ExtractUntil() As String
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

#Region "Extract Classes"
    ''' <summary>
    ''' Function to extract the Data of a Field into the passed Var
    ''' </summary>
    ''' <param name="Var">Var to place the extracted data into</param>
    ''' <param name="Element">The element to extract</param>
    ''' <param name="IsXML">Extract is from inner XML</param>
    ''' <returns>True if successful, else false</returns>
    ''' <remarks></remarks>
    Public Function Extract(ByRef Var As String, ByVal Element As String, Optional ByVal IsXML As Boolean = False, Optional ByVal IsPassword As Boolean = False) As Boolean
        Dim TagVal As String
        Try
            TagVal = ExtractTag(Element, IsPassword)
            If TagVal.Length > 0 Then
                If IsXML = False Then
                    TagVal = UDecode(TagVal)
                    If InStr(1, TagVal, "&") > 0 Then
                        TagVal = Replace(TagVal, "&apos;", "'")
                        TagVal = Replace(TagVal, "&quot;", """")
                        TagVal = Replace(TagVal, "&lt;", "<")
                        TagVal = Replace(TagVal, "&gt;", ">")
                    End If
                    If InStr(1, TagVal, "&#") > 0 Then
                        TagVal = Replace(TagVal, "&#xD;", vbCr)
                        TagVal = Replace(TagVal, "&#xA;", vbLf)
                        TagVal = Replace(TagVal, "&#x9;", vbTab)
                        TagVal = Replace(TagVal, "&#1A;", Chr(26))
                    End If
                    TagVal = Replace(TagVal, "&amp;", "&")
                End If
                Var = TagVal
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
    ''' Function to extract the Data of an Integer Field into the passed Var
    ''' </summary>
    ''' <param name="Var">Var to place the extracted data into</param>
    ''' <param name="Element">The element to extract</param>
    ''' <returns>True if successful, else false</returns>
    ''' <remarks></remarks>
    Public Function Extract(ByRef Var As Integer, ByVal Element As String) As Boolean
        Dim TagVal As String
        Try
            TagVal = ExtractTag(Element)
            If TagVal.Length > 0 Then
                Var = TagVal.IntFromString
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

    ''' <summary>
    ''' Function to extract the Data of a Single Field into the passed Var
    ''' </summary>
    ''' <param name="Var">Var to place the extracted data into</param>
    ''' <param name="Element">The element to extract</param>
    ''' <returns>True if successful, else false</returns>
    ''' <remarks></remarks>
    Public Function Extract(ByRef Var As Single, ByVal Element As String) As Boolean
        Dim TagVal As String
        Try
            TagVal = ExtractTag(Element)
            If TagVal.Length > 0 Then
                Var = TagVal.SngFromString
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

    ''' <summary>
    ''' Function to extract the Data of a Double Field into the passed Var
    ''' </summary>
    ''' <param name="Var">Var to place the extracted data into</param>
    ''' <param name="Element">The element to extract</param>
    ''' <returns>True if successful, else false</returns>
    ''' <remarks></remarks>
    Public Function Extract(ByRef Var As Double, ByVal Element As String) As Boolean
        Dim TagVal As String
        Try
            TagVal = ExtractTag(Element)
            If TagVal.Length > 0 Then
                Var = TagVal.DblFromString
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

    ''' <summary>
    ''' Function to extract the Data of a Boolean Field into the passed Var
    ''' </summary>
    ''' <param name="Var">Var to place the extracted data into</param>
    ''' <param name="Element">The element to extract</param>
    ''' <returns>True if successful, else false</returns>
    ''' <remarks></remarks>
    Public Function Extract(ByRef Var As Boolean, ByVal Element As String) As Boolean
        Dim TagVal As String
        Try
            TagVal = ExtractTag(Element)
            If TagVal.Length > 0 Then
                Var = TagVal.BoolFromString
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
    ''' Function to extract the Data of a Date Field into the passed Var
    ''' </summary>
    ''' <param name="Var">Var to place the extracted data into</param>
    ''' <param name="Element">The element to extract</param>
    ''' <returns>True if successful, else false</returns>
    ''' <remarks></remarks>
    Public Function Extract(ByRef Var As Date, ByVal Element As String) As Boolean
        Dim TagVal As String
        Try
            TagVal = ExtractTag(Element)
            If TagVal.Length > 0 Then
                If Date.TryParseExact(TagVal, "yyyy-MM-ddTHH:mm:ss", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, XPDate) = True Then
                    Var = XPDate
                    Extract = True
                ElseIf Date.TryParseExact(TagVal, "yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, XPDate) = True Then
                    Var = XPDate
                    Extract = True
                ElseIf Date.TryParseExact(TagVal, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, XPDate) = True Then
                    Var = XPDate
                    Extract = True
                ElseIf Date.TryParse(TagVal, XPDate) = False Then
                    Var = DateValue(TagVal)
                    Extract = True
                Else
                    Var = XPDate
                    Extract = True
                End If
            Else
                Var = DateTime.MinValue
                Extract = False
            End If
        Catch
            Var = DateTime.MinValue
            Extract = False
        End Try
    End Function

    ''' <summary>
    ''' Function to extract the Data of a Field into the passed Var
    ''' based on it's type
    ''' </summary>
    ''' <param name="Var">Var to place the extracted data into</param>
    ''' <param name="Element">The element to extract</param>
    ''' <param name="IsXML">Extract is from inner XML</param>
    ''' <returns>True if successful, else false</returns>
    ''' <remarks></remarks>
    Public Function Extract(ByRef Var As Object, ByVal Element As String, Optional ByVal IsXML As Boolean = False, Optional ByVal IsPassword As Boolean = False) As Boolean
        Dim TagVal As String
        Try
            TagVal = ExtractTag(Element, IsPassword)
            If TagVal.Length > 0 Then
                If IsXML = False Then
                    Var = XPVar(Var, TagVal)
                Else
                    Var = TagVal
                End If
                Extract = True
            Else
                Var = NullVar(Var)
                Extract = False
            End If
        Catch
            SystemError("XML.Extract", "")
            Extract = False
        End Try
    End Function

    ''' <summary>
    ''' Function to get only the document tag
    ''' </summary>
    ''' <param name="Element">The Element to extract the Data from</param>
    ''' <returns>The Data enclosed by the Tag specified</returns>
    ''' <remarks></remarks>
    Private Function ExtractTag(ByVal Element As String, Optional ByVal IsPassword As Boolean = False) As String
        Dim TagSt As Integer
        Dim TagEn As Integer
        Dim TagVal As String
        Try
            If XMLLowered = False Then
                XMLLower = XMLString.ToLower
                XMLLoweredLength = XMLLower.Length
                XMLLowered = True
            End If
            If XMLExtractUntil.Length > 0 And XMLExtractUntilPOS = 0 Then
                XMLExtractUntilPOS = InStr(1, XMLLower, XMLExtractUntil)
                If XMLExtractUntilPOS = 0 Then
                    XMLExtractUntil = ""
                End If
            End If
            If XMLPointer >= XMLLoweredLength Then
                Return ""
            End If
            Element = Element.ToLower
            TagSt = InStr(XMLPointer, XMLLower, "<" & Element & ">")
            Dim TagBl As Integer = InStr(XMLPointer, XMLLower, "<" & Element & "/>")
            If TagBl > 0 And (TagSt = 0 Or TagBl < TagSt) Then
                XMLPointer = TagBl + Element.Length + 3
                Return ""
            End If
            If TagSt = 0 Then
                TagSt = InStr(XMLPointer, XMLLower, "<" & Element & " />")
                If TagSt > 0 Then
                    XMLPointer = TagSt + Element.Length + 4
                    Return ""
                End If
            End If
            If XMLExtractUntilPOS > 0 And TagSt > XMLExtractUntilPOS Then
                TagSt = 0
            End If
            If TagSt > 0 Then
                TagEn = InStr(TagSt + 1, XMLLower, "</" & Element & ">")
                If TagEn > 0 Then
                    TagVal = Mid(XMLString, TagSt + Element.Length + 2, TagEn - (TagSt + Element.Length + 2))
                    XMLPointer = TagEn + Element.Length + 3
                Else
                    Return ""
                End If
            Else
                Return ""
            End If
            If IsPassword = True Then
                If Mid(TagVal, 1, 4) = "enc:" Then
                    Return XORDecryption(Mid(TagVal, 5))
                End If
            End If
            Return TagVal
        Catch
            SystemError("XML.ExtractTag", "")
            Return ""
        End Try
    End Function
#End Region

#Region "XP Classes"
    ''' <summary>
    ''' Function to extract the Data of a Field into based on Var type
    ''' </summary>
    ''' <param name="Var">The Variable</param>
    ''' <param name="Data">The Data</param>
    ''' <returns>The Data enclosed by the Tag specified</returns>
    ''' <remarks></remarks>
    Private Function XPVar(ByRef Var As Object, ByVal Data As String) As Object
        Try
            Select Case VarType(Var)
                Case vbString
                    XPString = Data
                    If XPString.Length > 0 Then
                        XPString = UDecode(XPString)
                        If InStr(1, XPString, "&") > 0 Then
                            XPString = Replace(XPString, "&apos;", "'")
                            XPString = Replace(XPString, "&quot;", """")
                            XPString = Replace(XPString, "&lt;", "<")
                            XPString = Replace(XPString, "&gt;", ">")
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
                Case vbSingle
                    XPSingle = Data
                    Return XPSingle
                Case vbDouble
                    XPDouble = Data
                    Return XPDouble
                Case vbDate
                    If Date.TryParse(Data, XPDate) = False Then
                        XPDate = Data.DateFromString
                    End If
                    Return XPDate
                Case vbBoolean
                    XPBoolean = Data.BoolFromString
                    Return XPBoolean
                Case Else
                    XPString = Data
                    If XPString.Length > 0 Then
                        XPString = Replace(XPString, "&apos;", "'")
                        XPString = Replace(XPString, "&quot;", """")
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
    ''' Function to get the empty value for a Var
    ''' </summary>
    ''' <param name="Var">The variable</param>
    ''' <returns>The empty value for the variable's type</returns>
    ''' <remarks></remarks>
    Private Function NullVar(ByRef Var As Object) As Object
        On Error Resume Next
        Select Case VarType(Var)
            Case vbString : Return ""
            Case VariantType.Short, VariantType.Integer, vbSingle, vbDouble, vbCurrency, vbDecimal, VariantType.Long : Return 0
            Case vbDate : Return Date.MinValue
            Case vbBoolean : Return False
            Case Else
                Return ""
        End Select
    End Function

#End Region

#Region "XML Building Functions"
    ''' <summary>
    ''' Function to append data to the XML String
    ''' </summary>
    ''' <param name="Data">Data to append</param>
    ''' <param name="Name">Name of the Element</param>
    ''' <remarks></remarks>
    Public Sub Append(ByVal Data As Object, ByVal Name As String)
        'Build XML Element
        Dim Str As String = ""
        Try
            'Check For Null Data
            If Data Is Nothing Then
                Data = ""
            End If
            Select Case VarType(Data)
                Case vbString
                    If CStr(Data).Length <> 0 Then
                        Str = Replace(Data.ToString, "&", "&amp;")
                        Str = Replace(Str, "'", "&apos;")
                        Str = Replace(Str, """", "&quot;")
                        Str = Replace(Str, "<", "&lt;")
                        Str = Replace(Str, ">", "&gt;")
                        Str = Replace(Str, vbTab, "&#x9;")
                        Str = Replace(Str, vbCr, "&#xD;")
                        Str = Replace(Str, vbLf, "&#xA;")
                        Str = Replace(Str, Chr(26), "&#1A;")
                        If DontEncode = False Then
                            Str = UEncode(Str)
                        End If
                    ElseIf blnEmitBlankTags = False Then
                        'Skip blank tags is specified
                        Exit Sub
                    End If
                Case vbDate
                    Str = Format(Data, "yyyy-MM-dd HH:mm:ss")
                Case VariantType.Short, VariantType.Integer, vbCurrency, VariantType.Long, vbSingle, vbDouble, vbDecimal
                    If IsNumeric(Data) = False Then Exit Sub
                    Str = Convert.ToString(Data, Globalization.CultureInfo.InvariantCulture)
                Case vbBoolean
                    If CBool(Data) Then
                        Str = "true"
                    Else
                        Str = "false"
                    End If
                Case Else
            End Select

            'Add the XML properly formed and indented
            If Str.Length > 0 Then
                XMLRM.Append(XMLIndent() & "<" & Name & ">" & Str & "</" & Name & ">" & XMLTerminator)
            ElseIf blnEmitBlankTags = True Then
                XMLRM.Append(XMLIndent() & "<" & Name & "/>" & XMLTerminator)
            End If
        Catch
            SystemError("XML.Append", "")
        End Try
    End Sub

    ''' <summary>
    ''' Function to append encoded data to the XML String
    ''' </summary>
    ''' <param name="Data">Data to append</param>
    ''' <param name="Name">Name of the Element</param>
    ''' <remarks></remarks>
    Public Sub AppendPassword(ByVal Data As String, ByVal Name As String)
        'Build XML Element
        Try
            'Check For Null Data
            If Data Is Nothing Then
                Data = ""
            End If
            'Add the XML properly formed and indented
            If Data.Length > 0 Then
                XMLRM.Append(XMLIndent() & "<" & Name & ">" & "enc:" & XOREncryption(Data) & "</" & Name & ">" & XMLTerminator)
            ElseIf blnEmitBlankTags = True Then
                XMLRM.Append(XMLIndent() & "<" & Name & "/>" & XMLTerminator)
            End If
        Catch
            SystemError("XML.AppendPassword", "")
        End Try
    End Sub

    ''' <summary>
    ''' Append XML data as part of another document
    ''' </summary>
    ''' <param name="XML">XML to append</param>
    ''' <param name="SectionName">Maybe wrapped in a section. This is the name of the section</param>
    ''' <remarks></remarks>
    Public Sub AppendXML(ByRef XML As String, Optional ByVal SectionName As String = "")
        Dim Lines As String()
        Dim L As String
        Dim i As Integer
        Try
            'Check For Null Data
            If XML Is Nothing Then
                XML = ""
            End If
            'Add the XML properly formed and indented
            If XML.Length > 0 Then
                If SectionName.Length > 0 Then XMLSectionStart(SectionName)
                Lines = Split(XML, vbLf)
                For i = 0 To UBound(Lines)
                    L = Lines(i).Trim()
                    If L.Length > 0 Then
                        XMLRM.Append(XMLIndent() & L & XMLTerminator)
                    End If
                Next
                If SectionName.Length > 0 Then XMLSectionEnd(SectionName)
            End If
        Catch
            SystemError("XML.AppendXML", "")
        End Try
    End Sub

#End Region

#Region "XML Format"
    ''' <summary>
    ''' Add the document header
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub XMLAddHeader()
        XMLRM.Append("<?xml version=""1.0"" encoding=""UTF-8"" ?>" & XMLTerminator)
    End Sub

    ''' <summary>
    ''' Function to get the XML string ready
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub XMLInit()
        Try
            If XMLRMInited = False Then
                XMLRM = New Text.StringBuilder
                XMLRMInited = True
            End If
        Catch
            SystemError("XMLInit", "")
        End Try
    End Sub

    ''' <summary>
    ''' Function to indent the XML Data to make it readable
    ''' </summary>
    ''' <returns>A string of n indents based on level</returns>
    ''' <remarks></remarks>
    Private Function XMLIndent() As String
        If blnEmitSmall = False Then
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
    ''' Function to add the XML Start of Section marker
    ''' </summary>
    ''' <param name="Name">Name of the section</param>
    ''' <remarks></remarks>
    Public Sub XMLSectionStart(ByVal Name As String)
        Try
            XMLRM.Append(XMLIndent() & "<" & Name & ">" & XMLTerminator)
            XMLLevel += 1
        Catch
            SystemError("XMLSectionStart", "")
        End Try
    End Sub


    ''' <summary>
    ''' Function to add the XML End of Section marker
    ''' </summary>
    ''' <param name="Name">Name of the section</param>
    ''' <remarks></remarks>
    Public Sub XMLSectionEnd(ByVal Name As String)
        Try
            If XMLLevel > 0 Then XMLLevel -= 1
            XMLRM.Append(XMLIndent() & "</" & Name & ">" & XMLTerminator)
        Catch
            SystemError("XMLSectionEnd", "")
        End Try
    End Sub

#End Region

#Region "Encoding Functions"

    ''' <summary>
    ''' Encode Text for serialization
    ''' </summary>
    ''' <param name="Text">Text to encode</param>
    ''' <returns>Encoding text</returns>
    ''' <remarks></remarks>
    Private Function UEncode(ByVal Text As String) As String
        Dim i As Integer
        Dim Ch As Integer
        Dim ctrl As Boolean
        Dim S As String
        Dim R As Text.StringBuilder

        Try
            'It is an error to do wide character encoding for only some characters in a string.
            'All of the characters are assumed to be 1 byte wide or 2 bytes wide.  No tagging of
            '1 and 2 byte wide characters is done.
            For i = 1 To Text.Length
                Ch = AscW(Mid(Text, i, 1))
                If Ch > 255 Or Ch < 0 Then
                    ctrl = True
                    Exit For
                End If
            Next

            If ctrl = True Then
                R = New Text.StringBuilder
                For i = 1 To Text.Length
                    Ch = AscW(Mid$(Text, i, 1))
                    S = "0000" & Hex$(Ch)
                    S = Right$(S, 4)
                    R.Append(S)
                Next
                Return Chr(2) & R.ToString
            End If


            Return Text
        Catch
            Return Text
        End Try
    End Function

    ''' <summary>
    ''' Function to decode text
    ''' </summary>
    ''' <param name="Text">Text to decode</param>
    ''' <returns>Decoded text</returns>
    ''' <remarks></remarks>
    Private Function UDecode(ByVal Text As String) As String
        Dim i As Integer
        Dim ch As Integer
        Dim S As String
        Dim B As Text.StringBuilder
        Try
            If Text.Length > 0 Then
                If Asc(Mid(Text, 1, 1)) = 2 Then
                    B = New Text.StringBuilder 'Encoded content
                    For i = 2 To Text.Length Step 4
                        S = Mid$(Text, i, 4)
                        ch = CInt(Val("&h" & S))
                        If ch <> 0 Then
                            B.Append(ChrW(ch))
                        End If
                    Next i
                    Return B.ToString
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
    ''' Simple decryption routine
    ''' </summary>
    ''' <param name="DataIn">Text to be decrypted</param>
    ''' <returns>Decrypted text</returns>
    ''' <remarks>Encryption results in hex values so the methodology is to take 2 bytes
    ''' from the DataIn field. Val will convert hex into a number. them to XOR it
    ''' with the CodeKey byte</remarks>
    Private Function XORDecryption(ByVal DataIn As String) As String
        Try
            Dim TempVal As Integer
            Dim TempDec As String = ""
            For i As Integer = 1 To (DataIn.Length / 2)
                TempVal = Val("&H" & Mid(DataIn, (2 * i) - 1, 2))
                Dim TempKey = Asc(Mid(CodeKey, i Mod (CodeKey.Length) + 1, 1))
                TempDec &= Chr(TempVal Xor TempKey)
            Next i
            Return TempDec
        Catch
            Return DataIn
        End Try
    End Function

    ''' <summary>
    ''' Simple encryption routine
    ''' </summary>
    ''' <param name="DataIn">Text to be encrypted</param>
    ''' <returns>Encrypted text</returns>
    ''' <remarks></remarks>
    Private Function XOREncryption(ByVal DataIn As String) As String
        Try
            Dim HexByte As String
            Dim TempDec As String = ""
            For i As Integer = 1 To DataIn.Length
                Dim TempVal = Asc(Mid(DataIn, i, 1))
                Dim TempKey = Asc(Mid(CodeKey, i Mod (CodeKey.Length) + 1, 1))
                HexByte = Hex(TempVal Xor TempKey)
                If Len(HexByte) = 1 Then HexByte = "0" & HexByte
                TempDec &= HexByte
            Next i
            Return TempDec
        Catch
            Return DataIn
        End Try
    End Function
#End Region


End Class
