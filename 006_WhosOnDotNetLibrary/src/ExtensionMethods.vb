' Text helpers callable as extension methods: lenient parsers that return a default instead of
' throwing, XML, URL and HTML encoding, whitespace tidying, duration text, and a gzip-plus-Base64
' round trip. Most methods catch every exception and return a fallback, which is the input, an
' empty string, zero or DateTime.MinValue. ExtractTag hands its value to XMLDecode, which calls
' EntityDecode for numeric entities. CompressToBase64String and DecompressFromBase64String share
' one layout: a 4-byte length prefix followed by the gzip data.
Imports System.Diagnostics.CodeAnalysis
Imports System.Globalization
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Net.Mail

<ExcludeFromCodeCoverage>
Module ExtensionMethods

    <Extension()>
    Function BoolFromString(Data As String) As Boolean
	Select Case Data.ToLower.Trim
	    Case "y", "yes", "true"
		Return True
	    Case Else
		Return False
	End Select
    End Function

    <Extension()>
    Function DateFromString(Data As String) As DateTime
	Try
	    ' An empty string returns MinValue, and a null string throws inside the Try and also
	    ' returns MinValue. The fixed invariant patterns are tried first. Only then does TryParse
	    ' fall back to the current culture's formats.
	    If Data.Length = 0 Then Return DateTime.MinValue
	    Dim Dt As DateTime
	    If DateTime.TryParseExact(Data, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, Dt) Then Return Dt
	    If DateTime.TryParseExact(Data, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, Dt) Then Return Dt
	    If DateTime.TryParseExact(Data, "yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, Dt) Then Return Dt
	    If DateTime.TryParse(Data, Dt) Then Return Dt
	    Return DateTime.MinValue
	Catch
	    Return DateTime.MinValue
	End Try
    End Function

    <Extension()>
    Function IntFromString(Data As String) As Integer
	Try
	    Dim i As Integer
	    ' NumberStyles.Integer allows surrounding spaces and a sign but no decimal point, so
	    ' "12.5" and out-of-range values both give 0.
	    If Data.Length > 0 AndAlso Int32.TryParse(Data, NumberStyles.Integer, CultureInfo.InvariantCulture, i) Then Return i
	    Return 0
	Catch
	    Return 0
	End Try
    End Function

    <Extension()>
    Function ShortFromString(Data As String) As Short
	Try
	    Dim i As Short
	    ' Values outside -32768..32767, such as "40000", fail TryParse and give 0.
	    If Data.Length > 0 AndAlso Int16.TryParse(Data, NumberStyles.Integer, CultureInfo.InvariantCulture, i) Then Return i
	    Return 0
	Catch
	    Return 0
	End Try
    End Function

    <Extension()>
    Function DecimalFromString(Data As String) As Decimal
	Try
	    Dim i As Decimal
	    ' NumberStyles.Number accepts thousands separators and a decimal point, so "1,234.5" gives
	    ' 1234.5. Returning Nothing from a Decimal function yields 0.
	    If Data.Length > 0 AndAlso Decimal.TryParse(Data, NumberStyles.Number, CultureInfo.InvariantCulture, i) Then Return i
	    Return Nothing
	Catch
	    Return Nothing
	End Try
    End Function

    <Extension()>
    Public Function SngFromString(Data As String) As Single
	Try
	    Dim i As Single
	    ' NumberStyles.Number has no exponent, so "1e3" gives 0 here, while DblFromString accepts
	    ' it.
	    If Data.Length > 0 AndAlso Single.TryParse(Data, NumberStyles.Number, CultureInfo.InvariantCulture, i) Then Return i
	    Return 0
	Catch
	    Return 0
	End Try
    End Function

    <Extension()>
    Function DblFromString(Data As String) As Double
	Try
	    Dim i As Double
	    ' Float permits a leading sign, spaces, a decimal point and an exponent, so "-1.5" gives
	    ' -1.5.
	    If Data.Length > 0 AndAlso Double.TryParse(Data, NumberStyles.Float, CultureInfo.InvariantCulture, i) Then Return i
	    Return 0
	Catch
	    Return 0
	End Try
    End Function

    <Extension()>
    Public Function ToStringFromArray(Data As String(), Index As Integer) As String
	Try
	    ' A negative index or a null array throws, and the empty Catch lets it fall through to "".
	    If Index <= Data.GetUpperBound(0) Then Return Data(Index)
	Catch
	End Try
	Return ""
    End Function

    <Extension()>
    Function DecodeTabsAndLf(text As String) As String
	Try
	    If text Is Nothing Then Return ""
	    If text.Trim.Length = 0 Then Return ""
	    ' The %TAB%, %CR% and %LF% placeholders become real control characters. The final Trim
	    ' also strips any that end up at either end.
	    text = text.Replace("%TAB%", vbTab)
	    text = text.Replace("%CR%", vbCr)
	    text = text.Replace("%LF%", vbLf)
	    Return text.Trim
	Catch
	    Return text
	End Try
    End Function

    <Extension()>
    Public Function RemoveInvalidFileNameChars(Data As String) As String
	On Error Resume Next
	Data = Data.Replace(":", "_")
	Data = Data.Replace("%", "_")
	Data = Data.Replace("~", "_")
	Data = Data.Replace("&", "_")
	Data = Data.Replace("*", "_")
	Data = Data.Replace("\", "_")
	Data = Data.Replace("(", "_")
	Data = Data.Replace("+", "_")
	Data = Data.Replace("?", "_")
	Data = Data.Replace("/", "_")
	Data = Data.Replace("|", "_")
	Data = Data.Replace("""", "_")
	Data = Data.Replace("<", "_")
	Data = Data.Replace(">", "_")
	Return Data
    End Function

    <Extension()>
    Public Function ContainsUnicode(Data As String) As Boolean
	Try
	    If Data.Length > 0 Then
		' ASCII encoding counts one byte per character, while UTF-8 needs two to four bytes for
		' any character above 127. The counts therefore differ only when a non-ASCII character is
		' present, so "café" gives 4 against 5, which is True.
		Dim DataAnsiLen As Integer = System.Text.ASCIIEncoding.ASCII.GetByteCount(Data)
		Dim DataUnicodeLen As Integer = System.Text.UTF8Encoding.UTF8.GetByteCount(Data)
		Return DataAnsiLen <> DataUnicodeLen
	    Else
		Return False
	    End If
	Catch
	    Return False
	End Try
    End Function

    <Extension()>
    Function ExtractTag(ByRef XML As String, TagName As String) As String
	Try
	    ' InStr is 1-based and case-insensitive here. Only the first opening tag is used, and it
	    ' must have no attributes. For "<a>x</a>" and tag "a", Pos1 is 1, Pos2 is 5 and StartLen
	    ' is 3, so Mid returns one character starting at 4, which is "x".
	    Dim Pos1 As Long = InStr(1, XML, "<" & TagName & ">", CompareMethod.Text)
	    If Pos1 > 0 Then
		Dim Pos2 As Long = InStr(Pos1 + 1, XML, "</" & TagName & ">", CompareMethod.Text)

		If Pos2 > Pos1 Then
		    Dim StartLen As Long = TagName.Length + 2
		    Dim Value As String = Mid(XML, Pos1 + StartLen, Pos2 - (Pos1 + StartLen))
		    Return XMLDecode(Value)
		Else
		    Return ""
		End If
	    Else
		Return ""
	    End If
	Catch
	    ' This resolves to the module-level SystemError in GlobalMethods, which records the
	    ' current Err description.
	    Call SystemError("Globals.ExtractTag")
	    Return ""
	End Try
    End Function

    ''' <summary>
    ''' Walks the text one character at a time. At "&amp;#" it looks for a ";" fewer than 8
    ''' characters ahead and converts the decimal digits between them with ChrW. For "&amp;#233;",
    ''' Pos2 is 6 and Mid(Data, 3, 3) is "233", which gives "é". Setting Pos1 to Pos2 makes Next
    ''' resume after the ";".
    ''' </summary>
    Private Function EntityDecode(ByRef Data As String) As String
	Try
	    Dim Response As New StringBuilder()
	    Dim Pos2 As Integer
	    Dim Pos2Check As String
	    Dim Chars As Integer
	    For Pos1 As Integer = 1 To Data.Length
		Pos2Check = Mid(Data, Pos1, 2)
		If Pos2Check = "&#" Then
		    Pos2 = InStr(Pos1, Data, ";")
		    If Pos2 > 0 And Pos2 - Pos1 < 8 Then
			Chars = IntFromString(Mid(Data, Pos1 + 2, (Pos2 - 2) - Pos1))
			' ChrW accepts -32768 through 65535, so shifting values above 32768 down by 65536 maps
			' to the same UTF-16 code unit.
			If Chars > 32768 Then Chars -= 65536
			Response.Append(ChrW(Chars))
			Pos1 = Pos2
		    Else
			Response.Append(Left(Pos2Check, 1))
		    End If
		Else
		    Response.Append(Left(Pos2Check, 1))
		End If
	    Next

	    Return Response.ToString
	Catch
	    Return Data
	End Try
    End Function

    <Extension()>
    Public Function URLEncode(Text As String) As String
	Try
	    ' HttpUtility.UrlEncode encodes as UTF-8 and turns spaces into "+".
	    Return Web.HttpUtility.UrlEncode(Text)
	Catch
	    Return Text
	End Try
    End Function

    <Extension()>
    Function URLDecode(Text As String) As String
	Try
	    Return Web.HttpUtility.UrlDecode(Text)
	Catch
	    Return Text
	End Try
    End Function

    <Extension()>
    Public Function XMLEncode(MessageData As String) As String
	Try
	    If MessageData Is Nothing Then Return ""
	    If MessageData.Length = 0 Then Return ""
	    ' "&" must be replaced first. Otherwise the '&' of the entities added after it would be
	    ' encoded again, e.g. "&lt;" would become "&amp;lt;".
	    Return Replace(Replace(Replace(Replace(Replace(MessageData, "&", "&amp;"), "<", "&lt;"), ">", "&gt;"), """", "&quot;"), "'", "&#39;")
	Catch
	    Return MessageData
	End Try
    End Function

    <Extension()>
    Function XMLDecode(MessageData As String) As String
	Try
	    If MessageData Is Nothing Then Return ""
	    If MessageData.Length = 0 Then Return ""
	    ' "&amp;" is decoded last so that escaped entities stay literal: "&amp;lt;" ends as
	    ' "&lt;", not "<". "&amp;#65;" contains no "&#" before that step, so it ends as "&#65;".
	    Dim MessageUpdate As String = Replace(MessageData, "&lt;", "<")
	    MessageUpdate = Replace(MessageUpdate, "&gt;", ">")
	    MessageUpdate = Replace(MessageUpdate, "&quot;", """")
	    MessageUpdate = Replace(MessageUpdate, "&#39;", "'")
	    If MessageUpdate.IndexOf("&#") <> -1 Then
		MessageUpdate = EntityDecode(MessageUpdate)
	    End If
	    MessageUpdate = Replace(MessageUpdate, "&amp;", "&")

	    Return MessageUpdate
	Catch
	    Return MessageData
	End Try
    End Function

    <Extension()>
    Public Function HTMLEncode(Text As String) As String
	Try
	    Return Web.HttpUtility.HtmlEncode(Text)
	Catch
	    Return Text
	End Try
    End Function

    <Extension()>
    Function HTMLDecode(Text As String) As String
	Try
	    Return Web.HttpUtility.HtmlDecode(Text)
	Catch
	    Return Text
	End Try
    End Function

    <Extension()>
    Function TrimBlanks(Text As String) As String
	Dim Tmp As String
	Dim Flag As Boolean
	Try
	    ' Runs of bare CR or bare LF pairs are first rewritten as CRLF CRLF. Triple CRLFs then
	    ' collapse to double, which leaves at most one blank line between paragraphs.
	    Tmp = vbCr & vbCr
	    If Text.IndexOf(Tmp) <> -1 Then
		Do
		    Text = Text.Replace(Tmp, vbCrLf & vbCrLf)
		Loop While Text.IndexOf(Tmp) <> -1
	    End If

	    Tmp = vbLf & vbLf
	    If Text.IndexOf(Tmp) <> -1 Then
		Do
		    Text = Text.Replace(Tmp, vbCrLf & vbCrLf)
		Loop While Text.IndexOf(Tmp) <> -1
	    End If

	    Tmp = vbCrLf & vbCrLf & vbCrLf
	    If Text.IndexOf(Tmp) <> -1 Then
		Do
		    Text = Text.Replace(Tmp, vbCrLf & vbCrLf)
		Loop While Text.IndexOf(Tmp) <> -1
	    End If

	    If Text.Length > 2 Then
		' Leading CRLF pairs are removed two characters at a time while more than two characters
		' remain. The final Trim handles a lone leftover break, so CRLF x4 + "Text" ends as
		' "Text".
		If Mid(Text, 1, 2) = vbCrLf Then
		    Do
			Text = Mid(Text, 3)
			If Text.Length > 2 Then
			    If Mid(Text, 1, 2) <> vbCrLf Then Flag = True
			Else
			    Flag = True
			End If
		    Loop Until Flag = True
		End If

		Flag = False
		If Text.Length > 2 Then
		    If Right(Text, 2) = vbCrLf Then
			Do
			    Text = Mid(Text, 1, Text.Length - 2)
			    If Text.Length > 2 Then
				If Right(Text, 2) <> vbCrLf Then Flag = True
			    Else
				Flag = True
			    End If
			Loop Until Flag = True
		    End If
		End If
	    End If

	    Return Text.Trim
	Catch
	    Return Text
	End Try
    End Function

    <Extension()>
    Public Function Compress(Text As String) As String
	Try
	    ' Every line break and tab becomes a space, and the loop then merges runs of spaces, so
	    ' "a" + Tab + Tab + "b" gives "a b".
	    Text = Text.Replace(vbCrLf, " ")
	    Text = Text.Replace(vbLf, " ")
	    Text = Text.Replace(vbCr, " ")
	    Text = Text.Replace(vbTab, " ")
	    Text = Text.Trim

	    If Text.IndexOf("  ") <> -1 Then
		Do
		    Text = Text.Replace("  ", " ")
		Loop While Text.IndexOf("  ") <> -1

	    End If

	    Return Text
	Catch
	    Return Text
	End Try
    End Function

    <Extension()>
    Function DurationFromSecondsLong(TotalSeconds As Long) As String
	Try
	    If TotalSeconds < 0 Then Return ""
	    ' Because \ binds tighter than Mod, TotalSeconds \ 60 Mod 60 is (TotalSeconds \ 60) Mod
	    ' 60. For 90061 this gives 1 minute, 1 hour and 1 day, so the result is "1 Day 1 Hour 1
	    ' Minute ". Under a day, the day part is omitted, so 300 gives "0 Hours 5 Minutes ".
	    Dim SecondsOnly As Integer = CInt(Int(TotalSeconds Mod 60))
	    Dim MinutesOnly As Integer = CInt(Int(TotalSeconds \ 60 Mod 60))
	    Dim HoursOnly As Integer = CInt(Int(TotalSeconds \ 3600 Mod 24))
	    Dim DaysOnly As Integer = CInt(Int(TotalSeconds \ 3600 \ 24))
	    Dim D, H, M As String
	    If DaysOnly = 1 Then D = " Day " Else D = " Days "
	    If HoursOnly = 1 Then H = " Hour " Else H = " Hours "
	    If MinutesOnly = 1 Then M = " Minute " Else M = " Minutes "
	    If DaysOnly = 0 Then
		Return HoursOnly & H & MinutesOnly & M
	    Else
		Return DaysOnly & D & HoursOnly & H & MinutesOnly & M
	    End If
	Catch
	    Return TotalSeconds.ToString
	End Try
    End Function

    <Extension()>
    Function StripHTMLTags(HTML As String) As String
	Try
	    ' <br> and <br /> become CRLF first so line breaks survive. The non-greedy pattern then
	    ' removes each <...> that sits on a single line, because "." does not match newlines.
	    Return System.Text.RegularExpressions.Regex.Replace(Replace(Replace(HTML, "<br>", vbCrLf, , , CompareMethod.Text), "<br />", vbCrLf, , , CompareMethod.Text), "<.*?>", "").Trim
	Catch
	    Return HTML
	End Try
    End Function

    <Extension()>
    Public Function CompressToBase64String(text As String) As String
	Try
	    ' The text is encoded as UTF-16 bytes. The gzip stream is opened with leaveOpen True so
	    ' that disposing it flushes the final block without closing ms, which is read afterwards.
	    Dim bytesRaw As Byte() = Encoding.Unicode.GetBytes(text)
	    Dim ms As New IO.MemoryStream()
	    Using Zip As New GZipStream(ms, CompressionMode.Compress, True)
		Zip.Write(bytesRaw, 0, bytesRaw.Length)
	    End Using
	    ms.Position = 0
	    Dim outStream As New IO.MemoryStream()
	    Dim compressed As Byte() = New Byte(ms.Length - 1) {}
	    ms.Read(compressed, 0, compressed.Length)
	    Dim gzBuffer As Byte() = New Byte(compressed.Length + 3) {}
	    Buffer.BlockCopy(compressed, 0, gzBuffer, 4, compressed.Length)
	    ' The first 4 bytes hold the uncompressed byte count, in BitConverter's byte order. "hi"
	    ' therefore stores 4 ahead of its gzip data.
	    Buffer.BlockCopy(BitConverter.GetBytes(bytesRaw.Length), 0, gzBuffer, 0, 4)
	    Return Convert.ToBase64String(gzBuffer)
	Catch
	    Return text
	End Try
    End Function

    <Extension()>
    Public Function DecompressFromBase64String(compressedText As String) As String
	Try
	    Dim gzBuffer As Byte() = Convert.FromBase64String(compressedText)
	    Using ms As New MemoryStream()
		' The length prefix sizes the output buffer. Read is called in a loop because one call may
		' return fewer bytes than requested. Any failure, including bad Base64, returns "",
		' whereas compression failures return the input.
		Dim msgLength As Integer = BitConverter.ToInt32(gzBuffer, 0)
		ms.Write(gzBuffer, 4, gzBuffer.Length - 4)
		Dim buffer As Byte() = New Byte(msgLength - 1) {}
		ms.Position = 0
		Using Zip As GZipStream = New GZipStream(ms, CompressionMode.Decompress)
		    Dim Offset As Integer = 0
		    Dim BytesRead As Integer
		    Do
			BytesRead = Zip.Read(buffer, Offset, buffer.Length - Offset)
			Offset += BytesRead
		    Loop While BytesRead > 0 AndAlso Offset < buffer.Length
		End Using
		Return Encoding.Unicode.GetString(buffer, 0, buffer.Length)
	    End Using
	Catch
	    Return ""
	End Try
    End Function

End Module
