''' <summary>
''' Writes XML into XMLRM through Append and the section calls, and reads values from a separate
''' document set through XML by searching for tag names.
''' </summary>
Public Class clsXML
    'P2 class, normal XML approach has to many problems, makes some outbound data difficult to manage XML specific characters  
    'Properties
    Private XMLPointer As Integer = 1
    ''' <summary>
    ''' Positions found in this lowercase copy are used to cut values from XMLString, so both must
    ''' be the same length.
    ''' </summary>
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
    '
    ' Allow for alternative line terminator (ie vbcr/vblf must be stripped of
    ' filters would normally strip it before throwing an error.
    '
    Public Property LineTerminator() As String
        Get
            LineTerminator = Me.XMLTerminator
        End Get
        Set(ByVal Value As String)
            Me.XMLTerminator = Value
        End Set
    End Property
    '
    ' XMLDoc not returned for extractval() but called so that string can be formatted
    ' if is not XML, for extract val.
    '
    Public Property XML() As String
        Get
            XML = Me.XMLString
        End Get
        Set(ByVal XMLText As String)
            If XMLText.Length <> 0 Then
                Me.XMLString = XMLText
                '
                ' ----- Strip off line feeds and tabs so they do not break up the data string
                '
                Me.XMLString = Replace(Me.XMLString, vbTab, "")
                ' Append writes tabs and line feeds inside values as #x9; and #xA;, so only layout
                ' is lost here.
                Me.XMLString = Replace(Me.XMLString, vbLf, "")
                Me.XMLString = Trim(Me.XMLString)
            Else
                Me.XMLString = ""
            End If
            ' Reset so the next Extract lowers the new text and scans from the start.
            Me.XMLLowered = False
            Me.XMLLower = Nothing
            Me.XMLLevel = 0
            Me.XMLPointer = 1
            Me.XMLExtractUntilPOS = 0
        End Set
    End Property
    '
    Public Function GetXML() As String
        On Error Resume Next
        '
        GetXML = Me.XMLRM.ToString
        '
    End Function
    '
    ' Use the regular function to also strip out the header and form tags
    '
    Public Property ExtractUntil() As String
        Get
            ExtractUntil = Me.XMLExtractUntil
        End Get
        Set(ByVal Value As String)
            ' Stored as a lowercase opening tag, so "Body" becomes "<body>".
            If Value.Length > 0 Then
                Me.XMLExtractUntil = "<" & LCase(Value) & ">"
            Else
                Me.XMLExtractUntil = ""
            End If
            Me.XMLExtractUntilPOS = 0
        End Set
    End Property
    '
    '=====================================================================================================
    '   Get an element, return true if element existed, else false
    '=====================================================================================================
    '
    Public Function Extract(ByRef Var As Object, ByVal Element As String, Optional ByVal IsXML As Boolean = False, Optional ByVal IsPassword As Boolean = False) As Boolean
        On Error GoTo ErrorTrap
        '
        Dim P1 As Integer
        Dim P2 As Integer
        Dim S As String
        '
        ' ----- lowercase the entire document on the first access
        '
        If Not Me.XMLLowered Then
            Me.XMLLower = Me.XMLString.ToLower
            Me.XMLLoweredLength = Me.XMLLower.Length
            Me.XMLLowered = True
        End If
        '
        ' ----- Update Extract Until pointer
        '
        If Me.XMLExtractUntil.Length > 0 And Me.XMLExtractUntilPOS = 0 Then
            ' Found once and kept; if the tag is absent the limit is dropped until ExtractUntil is
            ' set again.
            Me.XMLExtractUntilPOS = InStr(1, Me.XMLLower, Me.XMLExtractUntil)
            If Me.XMLExtractUntilPOS = 0 Then
                Me.XMLExtractUntil = ""
            End If
        End If
        '
        ' ----- Exit fast for short documents, pointer to end, or beyond Extract until point
        '
        If Me.XMLPointer >= Me.XMLLoweredLength Then
            Var = NullVar(Var)
            Return False
        End If
        '
        ' ----- Find elements
        '
        Element = LCase(Element)
        ' The search starts at XMLPointer, so values must be read in document order; a tag before
        ' the last one read is not found.
        P1 = InStr(Me.XMLPointer, Me.XMLLower, "<" & Element & ">")
        '
        ' ----- If Extraction point is active, reduce available lengths
        '
        If (Me.XMLExtractUntilPOS > 0) And (P1 > Me.XMLExtractUntilPOS) Then
            ' Only the opening tag is checked against the limit.
            P1 = 0
        End If
        '
        ' ----- If start element found, match the ending element
        '
        If P1 > 0 Then
            P2 = InStr(P1 + 1, Me.XMLLower, "</" & Element & ">")
            If P2 > 0 Then
                '
                ' ----- If the tag is found, and the closing tag found, return value
                '
                S = Mid(Me.XMLString, P1 + Len(Element) + 2, P2 - (P1 + Len(Element) + 2))
                Me.XMLPointer = P2 + Len(Element) + 3
                Extract = True
            Else
                '
                ' ----- closing tag not found, return no set
                '
                Var = NullVar(Var)
                Return False
            End If
        Else
            '
            ' ----- tag not found, return no set
            '
            Var = NullVar(Var)
            Return False
        End If
        '
        ' ----- set var with decoded data
        '
        If IsPassword Then
            ' The "enc:" prefix is the one AppendPassword writes.
            If Mid(S, 1, 4) = "enc:" Then
                Var = Me.DecryptString(Mid(S, 5))
            Else
                Var = Me.XPVar(Var, S)
            End If
            Return Extract
        Else
            ' IsXML returns the inner text with no unescaping, ready to be set as the XML of
            ' another instance.
            If Not IsXML Then
                Var = XPVar(Var, S)
                Return Extract
            Else
                Var = S
                Return Extract
            End If
        End If
        '
        ' ----- Error Trap
        '
ErrorTrap:
        Extract = False
        SystemError("XML.Extract")
    End Function
    '
    ' Decode from UTF16 conversion
    '
    Private Function XPVar(ByRef Var As Object, ByVal Data As String) As Object
        ' The conversion follows the type Var already holds, so the caller presets it, e.g. "" or
        ' 0. A failed conversion is raised to Extract, which returns False and leaves Var as it was.
        On Error GoTo Panic
        '
        '
        '
        Select Case VarType(Var)
            Case VariantType.String
                ' Hex decoding comes first, the reverse of Append, which escapes and then
                ' hex-encodes.
                XPVar = UDecode(Data)
                If InStr(1, XPVar, "&") > 0 Then
                    XPVar = Replace(XPVar, "&apos;", "'")
                    XPVar = Replace(XPVar, "&quot;", """")
                    XPVar = Replace(XPVar, "&lt;", "<")
                    XPVar = Replace(XPVar, "&gt;", ">")
                    XPVar = Replace(XPVar, "&amp;", "&")
                End If
                If InStr(1, XPVar, "#") > 0 Then
                    XPVar = Replace(XPVar, "#xD;", vbCr)
                    XPVar = Replace(XPVar, "#xA;", vbLf)
                    XPVar = Replace(XPVar, "#x9;", vbTab)
                    XPVar = Replace(XPVar, "#1A;", Chr(26))
                End If
            Case VariantType.Integer
                XPVar = CInt(Data)
            Case VariantType.Long
                XPVar = CLng(Data)
            Case VariantType.Single
                XPVar = CSng(Data)
            Case VariantType.Double
                XPVar = CDbl(Data)
            Case VariantType.Date
                ' Append writes dates as "yyyy-MM-dd HH:mm:ss", so a space means a time part
                ' follows.
                If InStr(1, Data, " ") > 0 Then
                    XPVar = DateValue(Data) + TimeValue(Data).TimeOfDay
                Else
                    XPVar = DateValue(Data)
                End If
            Case VariantType.Boolean
                ' Append writes True as -1 and never writes False.
                XPVar = CBool(Data)
            Case Else
                XPVar = Data
                XPVar = Replace(XPVar, "&apos;", "'")
                XPVar = Replace(XPVar, "&quot;", """")
                XPVar = Replace(XPVar, "&lt;", "<")
                XPVar = Replace(XPVar, "&gt;", ">")
                XPVar = Replace(XPVar, "&amp;", "&")
                XPVar = Replace(XPVar, "#xD;", vbCr)
                XPVar = Replace(XPVar, "#xA;", vbLf)
                XPVar = Replace(XPVar, "#x9;", vbTab)
        End Select
        '
        Exit Function
Panic:
        Err.Raise(Err.Number)
    End Function
    '
    '=====================================================================================================
    '   NullVar( Var As ) Object
    '       based on the input var as object, return a properly type null value
    '=====================================================================================================
    '
    Private Function NullVar(ByRef Var As Object) As Object
        ' The value a missing element reads as. Types not listed, such as Short or Decimal, get an
        ' empty string.
        Select Case VarType(Var)
            Case VariantType.String
                NullVar = ""
            Case VariantType.Integer, VariantType.Single, VariantType.Double, VariantType.Currency, VariantType.Long
                NullVar = 0
            Case VariantType.Date
                NullVar = Date.MinValue
            Case VariantType.Boolean
                NullVar = False
            Case Else
                NullVar = ""
        End Select
    End Function
    '
    Public Sub Append(ByVal Data As Object, ByVal Name As String)
        ' Empty strings, zero Integer or Long values and False are not written; reading them back
        ' gives the same value through NullVar.
        On Error GoTo ErrorTrap
        '
        Select Case VarType(Data)
            Case VariantType.String
                If CStr(Data).Length = 0 Then
                    Exit Sub
                End If
                ' Ampersands first, so the entities added next are not escaped again.
                Data = Replace(Data, "&", "&amp;")
                Data = Replace(Data, "'", "&apos;")
                Data = Replace(Data, """", "&quot;")
                Data = Replace(Data, "<", "&lt;")
                Data = Replace(Data, ">", "&gt;")
                ' These codes survive the XML setter, which strips raw tabs and line feeds.
                Data = Replace(Data, vbTab, "#x9;")
                Data = Replace(Data, vbCr, "#xD;")
                Data = Replace(Data, vbLf, "#xA;")
                Data = Replace(Data, Chr(26), "#1A;")
                Data = UEncode(CStr(Data))
            Case VariantType.Date
                Data = Format(Data, "yyyy-MM-dd HH:mm:ss")
            Case VariantType.Integer, VariantType.Currency, VariantType.Long
                If (Data = 0) Then Exit Sub
            Case VariantType.Boolean
                If Data = True Then
                    Data = -1
                Else
                    Exit Sub
                End If
            Case VariantType.Single
            Case VariantType.Double
            Case VariantType.Object
            Case VariantType.Error
        End Select
        '
        XMLRM.Append(XMLIndent() & "<" & Name & ">" & CStr(Data) & "</" & Name & ">" & Me.XMLTerminator)
        Exit Sub
        '
        ' ----- Error Trap
        '
ErrorTrap:
        SystemError("XML.Append")
    End Sub
    '
    '=====================================================================================================
    '   append password data with an 'enc:' prefix, so that an interface can know not to decode it
    '   This should fix the problem of things like semicolons and equal signs in encrypted data
    '   strings, that may not translate well over simple XML.Append(data)
    '=====================================================================================================
    '
    Public Sub AppendPassword(ByVal Data As String, ByVal Name As String)
        ' Empty passwords are skipped.
        On Error GoTo ErrorTrap
        '
        If Len(Data) > 0 Then XMLRM.Append(XMLIndent() & "<" & Name & ">enc:" & EncryptString(Data) & "</" & Name & ">" & Me.XMLTerminator)
        '
        Exit Sub
        '
        ' ----- Error Trap
        '
ErrorTrap:
        SystemError("XML.AppendPassword")
    End Sub
    '
    ' AppendXML, takes an XML string and appends it to the end (adding recursive levels).
    '
    Public Sub AppendXML(ByRef XML As String, Optional ByVal SectionName As String = "")
        ' Lines are trimmed, blank ones dropped, and the rest re-indented at the current level
        ' inside SectionName if given.
        On Error GoTo ErrorTrap
        '
        Dim Data() As String
        Dim i As Long
        Dim S As String
        '
        If Len(XML) <= 0 Then Exit Sub
        If Len(SectionName) > 0 Then Call XMLSectionStart(SectionName)
        Data = Split(XML, vbLf)
        For i = 0 To UBound(Data)
            S = Trim(Data(i))
            If Len(S) > 0 Then
                XMLRM.Append(XMLIndent() & S & Me.XMLTerminator)
            End If
        Next
        If Len(SectionName) > 0 Then Call XMLSectionEnd(SectionName)
        '
        Exit Sub
        '
        ' ----- Error Trap
        '
ErrorTrap:
        SystemError("XML.AppendXML")
    End Sub
    '
    ' Auto-add the XML header to the file ending
    '
    Public Sub XMLAddHeader()
        ' Only a header when called before anything else is appended.
        XMLRM.Append("<?xml version=""1.0"" encoding=""UTF-8"" ?>" & Me.XMLTerminator)
    End Sub
    '
    '
    Private Sub XMLInit()
        On Error GoTo ErrorTrap
        '
        If Me.XMLRMInited Then Exit Sub
        XMLRM = New Text.StringBuilder
        Me.XMLRMInited = True
        Exit Sub
        '
        ' ----- Error Trap
        '
ErrorTrap:
        SystemError("XMLInit")
    End Sub
    '
    ' ----- add a level of indent based on the current XML level, but only
    '       when the line terminators are vblf
    '
    Private Function XMLIndent() As String
        ' One tab per level, e.g. level 2 gives two tabs.
        If (Me.XMLLevel > 0) And (Me.XMLTerminator = vbLf) Then
            XMLIndent = New String(ControlChars.Tab, Me.XMLLevel)
        Else
            XMLIndent = ""
        End If
    End Function
    '
    ' ----- Build an XML for a section doc
    '
    Public Sub XMLSectionStart(ByVal Name As String)
        On Error GoTo ErrorTrap
        '
        XMLRM.Append(XMLIndent() & "<" & Name & ">" & Me.XMLTerminator)
        Me.XMLLevel = Me.XMLLevel + 1
        Exit Sub
        '
        ' ----- Error Trap
        '
ErrorTrap:
        SystemError("XMLSectionStart")
    End Sub
    '
    Public Sub XMLSectionEnd(ByVal Name As String)
        On Error GoTo ErrorTrap
        '
        If Me.XMLLevel > 0 Then Me.XMLLevel = Me.XMLLevel - 1
        XMLRM.Append(XMLIndent() & "</" & Name & ">" & Me.XMLTerminator)
        '
        Exit Sub
        '
        ' ----- Error Trap
        '
ErrorTrap:
        SystemError("XMLSectionEnd")
    End Sub
    '
    ' Encode text holding characters above 255 as chr(2) followed by 4-digit hex codes
    '
    Private Function UEncode(ByVal Text As String) As String
        ' Text with any character above 255 becomes Chr(2) then four hex digits per character,
        ' e.g. "aΩ" gives Chr(2) & "006103A9".
        On Error Resume Next
        '
        Dim I As Integer
        Dim C As Integer
        Dim HexText As String
        Dim IsNeeded As Boolean
        '
        '   Test if necessary
        '
        For I = 1 To Len(Text)
            C = AscW(Mid(Text, I, 1))
            If ((C > 255) Or (C < 0)) Then
                IsNeeded = True
                Exit For
            End If
        Next
        If IsNeeded Then
            Dim XMLData As New Text.StringBuilder
            '
            For I = 1 To Len(Text)
                C = AscW(Mid(Text, I, 1))
                HexText = "0000" & Hex(C)
                HexText = Right(HexText, 4)
                XMLData.Append(HexText)
            Next
            UEncode = Chr(2) & XMLData.ToString
        Else
            UEncode = Text
        End If
        '
    End Function
    '
    '
    '
    Private Function UDecode(ByVal Text As String) As String
        On Error Resume Next
        '
        Dim I As Integer
        Dim C As Integer
        Dim Hex As String
        '
        If Len(Text) > 0 Then
            ' Only text starting with Chr(2) is read as hex, in four-digit groups from the second
            ' character; a zero code is dropped.
            If Asc(Mid(Text, 1, 1)) = 2 Then
                Dim XMLData As New Text.StringBuilder
                '   Build the xml data 
                For I = 2 To Len(Text) Step 4
                    Hex = Mid(Text, I, 4)
                    C = CInt(Val("&h" & Hex))
                    If (C <> 0) Then
                        XMLData.Append(ChrW(C))
                    End If
                Next
                UDecode = XMLData.ToString
            Else
                UDecode = Text
            End If
        Else
            UDecode = Text
        End If
        '
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Security
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '
    Private Function DecryptString(ByVal value As String) As String
        '
        DecryptString = ""
        '
    End Function
    '
    Private Function EncryptString(ByVal value As String) As String
        '
        EncryptString = ""
        '
    End Function
    '
    Private Sub SystemError(ByVal FromProc As String)
    End Sub
End Class
