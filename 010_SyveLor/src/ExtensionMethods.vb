Option Strict On
Option Explicit On

Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web

Namespace SyveLor
''' <summary>
''' Most members catch their own exceptions and return a fallback (0, "", MinValue, False or the
''' input) instead of throwing.
''' </summary>
Public Module ExtensionMethods

#Region " Conversions FromString "

    ''' <summary>
    ''' Returns Boolean value from string ("YES","TRUE","Y" = True)
    ''' </summary>
    ''' <remarks>Not case sensitive</remarks>
    ''' <param name="Data">String containing Y, YES, N, NO</param>
    ''' <returns>True or False value, always</returns>
    <Extension()>
    Public Function BoolFromString(ByVal Data As String) As Boolean
        ' Data must not be Nothing; there is no Try here.
        Dim StringValue As String = Data.ToLower.Trim
        ' Any other text, including "n", "no", "1" or "false", gives False.
        If StringValue = "y" OrElse StringValue = "yes" OrElse StringValue = "true" Then Return True Else Return False
    End Function

    ''' <summary>
    ''' Gives "Y" or "N", which BoolFromString reads back as True or False.
    ''' </summary>
    <Extension()>
    Public Function YorNFromBool(ByVal value As Boolean) As String
        If value = True Then Return "Y" Else Return "N"
    End Function

    ''' <summary>
    ''' Obtain a Date value from textual Date (dates from various formats)
    ''' </summary>
    ''' <param name="Data">Textual representation of a Date</param>
    ''' <returns>Date value of data, or DateTime.MinValue if invalid value</returns>
    <Extension()>
    Public Function DateFromString(ByVal Data As String) As Date
        ' Nothing makes Data.Length throw; the catch returns MinValue.
        Try
            'Compatible / International formats
            Dim Value As Date
            If Data.Length = 0 Then Return Date.MinValue
            ' Exact invariant patterns come first so these layouts read the same in every culture;
            ' only then does TryParse use the current culture.
            If Date.TryParseExact(Data, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, Value) Then Return Value
            If Date.TryParseExact(Data, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, Value) Then Return Value
            If Date.TryParseExact(Data, "yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, Value) Then Return Value
            If Date.TryParse(Data, Value) Then Return Value
            'Invalid format, cannot convert
            Return Date.MinValue
        Catch
            Return Date.MinValue
        End Try
    End Function

    ''' <summary>
    ''' Obtain an integer value from a string containing a textual representation of an integer (eg. "1234")
    ''' </summary>
    ''' <param name="Data">Integer represented as a string</param>
    ''' <returns>Integer value of specified string (usually, digits only, without decimal places)</returns>
    <Extension()>
    Public Function IntFromString(ByVal Data As String) As Integer
        Try
            Dim Value As Integer
            ' Nothing throws on Length and is caught, so it gives 0 like empty text, non-numeric
            ' text or a value outside Integer range.
            If Data.Length > 0 AndAlso Integer.TryParse(Data, NumberStyles.Integer, CultureInfo.InvariantCulture, Value) Then Return Value
            Return 0
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Obtain Int64 (long integer) from string
    ''' </summary>
    <Extension()>
    Public Function LngFromString(ByVal Data As String) As Int64
        Try
            Dim Value As Int64
            If Data.Length > 0 AndAlso Int64.TryParse(Data, NumberStyles.Integer, CultureInfo.InvariantCulture, Value) Then Return Value
            Return 0
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Obtain decimal value from textual (decimal) representation of a number
    ''' </summary>
    ''' <param name="Data">Textual representation of decimal number</param>
    ''' <returns>String converted to a decimal value</returns>
    <Extension()>
    Public Function DecimalFromString(ByVal Data As String) As Decimal
        Try
            Dim Value As Decimal
            ' NumberStyles.Number takes a sign, "," thousands separators and "." decimals, as in
            ' "-1,234.5", but no exponent.
            If Data.Length > 0 AndAlso Decimal.TryParse(Data, NumberStyles.Number, CultureInfo.InvariantCulture, Value) Then Return Value
            Return 0
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Obtain single-precision value from a string
    ''' </summary>
    <Extension()>
    Public Function SngFromString(ByVal Data As String) As Single
        Try
            Dim Value As Single
            If Data.Length > 0 AndAlso Single.TryParse(Data, NumberStyles.Number, CultureInfo.InvariantCulture, Value) Then Return Value
            Return 0
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Obtain double value from a string
    ''' </summary>
    <Extension()>
    Public Function DblFromString(ByVal Data As String) As Double
        Try
            Dim Value As Double
            ' Float takes a leading sign, a "." and an exponent, and AllowThousands "," separators:
            ' "-1.5" gives -1.5, "1e3" 1000 and "1,000" 1000.
            If Data.Length > 0 AndAlso Double.TryParse(Data, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, Value) Then Return Value
            Return 0
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Access an element of an array, return empty string if array-bounds exceeded
    ''' </summary>
    <Extension()>
    Public Function ToStringFromArray(Data() As String, ByVal Index As Integer) As String
        Try
            ' A negative index or a Nothing array throws and is caught, giving "".
            If Index <= Data.GetUpperBound(0) Then Return Data(Index) Else Return ""
        Catch
            Return ""
        End Try
    End Function


#End Region

#Region " String text manipulation "

    ''' <summary>
    ''' Replaces special text %CR%, %LF% and %TAB% with actual characters in a string.
    ''' </summary>
    ''' <param name="text">String containing special text to decode</param>
    ''' <returns>String with special characters decoded</returns>
    <Extension()>
    Public Function DecodeTabsAndLf(ByVal text As String) As String
        Try
            'No text
            If text Is Nothing Then Return ""
            If text.Trim.Length = 0 Then Return ""
            'Replace text with actual characters
            text = text.Replace("%TAB%", ControlChars.Tab)
            text = text.Replace("%CR%", ControlChars.Cr)
            text = text.Replace("%LF%", ControlChars.Lf)
            ' Trim also strips tab, CR and LF, so encoded ones at either end are removed too.
            Return text.Trim
        Catch
            Return text
        End Try
    End Function


    ''' <summary>
    ''' Replaces characters that are not allowed in a Windows FileName with underscore _ characters
    ''' </summary>
    ''' <remarks>Characters replaced here with underscore _ characters are: / \ * ? .. : ~ + ( &amp; %</remarks>
    ''' <returns>Cleaned up filename with invalid characters replaced with underscore _ characters</returns>
    <Extension()>
    Public Function RemoveInvalidFileNameChars(ByVal Data As String) As String
        ' With On Error Resume Next, a Nothing input skips every Replace and comes back as
        ' Nothing.
        On Error Resume Next
        Data = Data.Replace(":", "_")
        Data = Data.Replace("%", "_")
        Data = Data.Replace("~", "_")
        Data = Data.Replace("&", "_")
        Data = Data.Replace("*", "_")
        Data = Data.Replace("\", "_")
        Data = Data.Replace("/", "_")
        Data = Data.Replace("(", "_")
        Data = Data.Replace("+", "_")
        Data = Data.Replace("?", "_")
        ' ".." is replaced last, pair by pair: "a...b" becomes "a_.b".
        Data = Data.Replace("..", "_")
        Return Data
    End Function

    ''' <summary>
    ''' Determines whether provided string contains any Unicode characters
    ''' </summary>
    ''' <param name="Data">String to check</param>
    ''' <returns>True if Unicode, False if not detected</returns>
    <Extension()>
    Public Function ContainsUnicode(ByVal Data As String) As Boolean
        Try
            If Data.Length > 0 Then
                ' ASCII counts one byte per character, UTF-8 two or more for any character above
                ' 127, so the counts differ only then: "café" gives 4 and 5.
                Dim byteCount As Integer = Encoding.ASCII.GetByteCount(Data)
                Dim charCount As Integer = Encoding.UTF8.GetByteCount(Data)
                Return byteCount <> charCount
            Else
                Return False
            End If
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Determines whether a word appears to contain a vowel or not, useful to determine if text is "jibberish" or not
    ''' </summary>
    ''' <param name="Word">Text to search</param>
    ''' <returns>True if contains a vowel, False if not detected</returns>
    <Extension()>
    Public Function HasVowel(ByVal Word As String) As Boolean
        Try
            'Scan for at least 1 vowel
            If Word.IndexOf("a") <> -1 Then Return True
            If Word.IndexOf("e") <> -1 Then Return True
            If Word.IndexOf("i") <> -1 Then Return True
            If Word.IndexOf("o") <> -1 Then Return True
            If Word.IndexOf("u") <> -1 Then Return True
            Return False
        Catch
            ' On failure, such as Nothing input, the word is treated as having a vowel.
            Return True
        End Try
    End Function

#End Region

#Region " XML tag and string handling "

    ''' <summary>
    ''' Get text of a specific &lt;tag&gt;...&lt;/tag&gt; within a string (as per XML data)
    ''' </summary>
    ''' <param name="XML">String containing XML to search</param>
    ''' <param name="TagName">Tag to search for</param>
    ''' <returns>Text found within the XML tag, or empty string if not found</returns>
    <Extension()>
    Public Function ExtractTag(ByRef XML As String, ByVal TagName As String) As String
        Try
            ' Matching ignores case and finds only the first exact "<name>"; a tag with attributes
            ' is not found.
            Dim TagPos As Long = InStr(1, XML, "<" & TagName & ">", CompareMethod.Text)
            If TagPos > 0 Then
                ' The first closing tag after the opening one ends the match, even when tags of
                ' the same name are nested.
                Dim CloseTagPos As Long = InStr(CInt(TagPos + 1), XML, "</" & TagName & ">", CompareMethod.Text)
                If CloseTagPos > TagPos Then
                    Dim TagLength As Long = TagName.Length + 2 'Length of <tag> characters
                    ' TagPos is the 1-based position of "<" and TagLength is the length of
                    ' "<name>". Example "<a>hi</a>" with "a": TagPos 1, CloseTagPos 6, TagLength
                    ' 3, so Mid$(XML, 4, 2) = "hi".
                    Return XMLDecode(Mid$(XML, CInt(TagPos + TagLength), CInt(CloseTagPos - (TagPos + TagLength))))
                End If
            End If
            Return ""
        Catch
            SystemError("Globals.ExtractTag", "")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Removes a specific tag from XML data, returns existing string without the tag
    ''' </summary>
    ''' <param name="XML">String containing XML to search</param>
    ''' <param name="TagName">Tag to search for</param>
    ''' <returns>String without the text including the tag</returns>
    <Extension()>
    Public Function RemoveTag(ByRef XML As String, ByVal TagName As String) As String
        Try
            Dim TagPos As Long = InStr(1, XML, "<" & TagName & ">", CompareMethod.Text)
            If TagPos > 0 Then
                Dim CloseTagPos As Long = InStr(CInt(TagPos + 1), XML, "</" & TagName & ">", CompareMethod.Text)
                If CloseTagPos > TagPos Then
                    Dim TagLength As Long = TagName.Length + 2 'Length of <tag> characters
                    ' The closing tag is one character longer than TagLength, so the tail starts
                    ' at CloseTagPos + TagLength + 1. Example "x<a>hi</a>y": CloseTagPos 7, tail
                    ' from 11 is "y", result "xy".
                    Return Mid$(XML, 1, CInt(TagPos - 1)) & Mid$(XML, CInt(CloseTagPos + TagLength + 1))
                Else
                    Return XML
                End If
            Else
                Return XML
            End If
        Catch
            SystemError("Globals.RemoveTag", "")
            Return XML
        End Try
    End Function

    ''' <summary>
    ''' Encode provided text for proper placement within an URL (link)
    ''' </summary>
    ''' <param name="Text">Text to encode</param>
    ''' <returns>URL encoded string (ie. for insertion within an URL/link)</returns>
    <Extension()>
    Public Function URLEncode(ByVal Text As String) As String
        Try
            Return HttpUtility.UrlEncode(Text)
        Catch
            Return Text
        End Try
    End Function

    ''' <summary>
    ''' Decode URL-encoded text (http data string)
    ''' </summary>
    ''' <param name="Text">Text to be decoded</param>
    ''' <returns>Decoded http string converted back to an actual string</returns>
    <Extension()>
    Public Function URLDecode(ByVal Text As String) As String
        Try
            Return HttpUtility.UrlDecode(Text)
        Catch
            Return Text
        End Try
    End Function

    ''' <summary>
    ''' Applies XML character encoding to a string (&amp;amp; &amp;lt; &amp;gt; &amp;quot; and &amp;#39;)
    ''' </summary>
    ''' <param name="MessageData">String to encode</param>
    ''' <returns>XML encoded string</returns>
    <Extension()>
    Public Function XMLEncode(ByVal MessageData As String) As String
        Try
            If MessageData Is Nothing Then Return ""
            If MessageData.Length = 0 Then Return ""
            ' "&" must be replaced first; done later, it would turn the "&" of "&lt;" and the
            ' others into "&amp;lt;".
            Return (Replace(Replace(Replace(Replace(Replace(MessageData,
                "&", "&amp;"),
                "<", "&lt;"),
                ">", "&gt;"),
                """", "&quot;"),
                "'", "&#39;"))
        Catch
            Return MessageData
        End Try
    End Function

    ''' <summary>
    ''' Decodes XML text (converting &amp;amp; &amp;lt; &amp;gt; &amp;quot; and &amp;#39; and &amp;#nnn;) back to standard characters
    ''' </summary>
    ''' <param name="MessageData">Text to XML decode</param>
    ''' <returns>Decoded text</returns>
    <Extension()>
    Public Function XMLDecode(ByVal MessageData As String) As String
        Try
            If MessageData Is Nothing Then Return ""
            If MessageData.Length = 0 Then Return ""
            Dim TmpStr As String = Replace(MessageData, "&lt;", "<")
            TmpStr = Replace(TmpStr, "&gt;", ">")
            TmpStr = Replace(TmpStr, "&quot;", """")
            TmpStr = Replace(TmpStr, "&#39;", "'")
            ' Numeric references such as "&#169;" left after the fixed replacements go to
            ' HTMLDecode, which also decodes "&amp;" and any other entity still present;
            ' otherwise "&amp;" is decoded last so it is not decoded a second time.
            If TmpStr.IndexOf("&#") <> -1 Then TmpStr = HTMLDecode(TmpStr) Else TmpStr = Replace(TmpStr, "&amp;", "&")
            Return TmpStr
        Catch
            Return MessageData
        End Try
    End Function

    ''' <summary>
    ''' Encodes HTML text (converting markup characters to their HTML entity equivalents)
    ''' </summary>
    <Extension()>
    Public Function HTMLEncode(ByVal Text As String) As String
        Try
            Return HttpUtility.HtmlEncode(Text)
        Catch
            Return Text
        End Try
    End Function

    ''' <summary>
    ''' Decodes HTML encoded text back to standard characters (applies to web-page /html compatible content (as it may contain markup characters)
    ''' </summary>
    <Extension()>
    Public Function HTMLDecode(ByVal Text As String) As String
        Try
            Return HttpUtility.HtmlDecode(Text)
        Catch
            Return Text
        End Try
    End Function

    ''' <summary>
    ''' Removes all end characters equivalent to "EndChar" (for example if EndChar="/", then trailing / trailing// traling/// would all be removed
    ''' </summary>
    <Extension()>
    Public Function TrimEndIfEqualTo(ByVal Text As String, ByVal EndChar As String) As String
        Try
            Text = Text.Trim
            ' Mid$ compares a single character, so only a one-character EndChar can match.
            If Mid$(Text, Text.Length, 1) = EndChar Then
                Do
                    ' If every character is EndChar, Text ends empty and Mid$ with start 0 throws;
                    ' the catch then returns "".
                    Text = Mid$(Text, 1, Text.Length - 1)
                Loop While Mid$(Text, Text.Length, 1) = EndChar
            End If
            Return Text
        Catch ex As System.Exception
            Return Text
        End Try
    End Function

    ''' <summary>
    ''' Removes leading / trailing and any extended empty lines (repeating crlf crlf crlf pairs) from text (if any)
    ''' </summary>
    <Extension()>
    Public Function TrimBlanks(ByVal Text As String) As String
        Try
            Dim BadSpace As String
            Dim Finished As Boolean

            'Fix any LF only or CR only line endings (windows requires CRLF line endings)...
            If Text.IndexOf(vbLf) <> -1 And Text.IndexOf(vbCr) = -1 Then
                Text = Text.Replace(ControlChars.Cr, "")
                Text = Text.Replace(ControlChars.Lf, ControlChars.CrLf)
            ElseIf Text.IndexOf(vbCr) <> -1 And Text.IndexOf(vbLf) = -1 Then
                Text = Text.Replace(ControlChars.Lf, "")
                Text = Text.Replace(ControlChars.Cr, ControlChars.CrLf)
            End If

            'CRCR => CRLFCRLF double space => extended line breaks
            BadSpace = ControlChars.Cr & ControlChars.Cr
            If Text.IndexOf(BadSpace) <> -1 Then
                Do
                    Text = Text.Replace(BadSpace, ControlChars.CrLf & ControlChars.CrLf)
                Loop Until Text.IndexOf(BadSpace) = -1
            End If

            'LFLF => CRLFCRLF
            BadSpace = ControlChars.Lf & ControlChars.Lf
            If Text.IndexOf(BadSpace) <> -1 Then
                Do
                    Text = Text.Replace(BadSpace, ControlChars.CrLf & ControlChars.CrLf)
                Loop Until Text.IndexOf(BadSpace) = -1
            End If

            'OK - now we can look for CRLFCRLFCRLF sequences
            BadSpace = ControlChars.CrLf & ControlChars.CrLf & ControlChars.CrLf
            If Text.IndexOf(BadSpace) <> -1 Then
                Do
                    ' Replace does not overlap, so four CRLFs become three and need a second pass
                    ' to reach two; at most one blank line remains.
                    Text = Text.Replace(BadSpace, ControlChars.CrLf & ControlChars.CrLf)
                Loop Until Text.IndexOf(BadSpace) = -1
            End If

            'Leading
            If Text.Length > 2 Then 'Need to confirm at least 3 characters
                If Mid$(Text, 1, 2) = ControlChars.CrLf Then
                    Do
                        Text = Mid$(Text, 3)
                        If Text.Length > 2 Then
                            If Mid$(Text, 1, 2) <> ControlChars.CrLf Then Finished = True
                        Else
                            Finished = True
                        End If
                    Loop Until Finished
                End If

                'Trailing
                Finished = False
                If Text.Length > 2 Then
                    If Right$(Text, 2) = ControlChars.CrLf Then
                        Do
                            Text = Mid$(Text, 1, Text.Length - 2)
                            If Text.Length > 2 Then
                                If Right$(Text, 2) <> ControlChars.CrLf Then Finished = True
                            Else
                                Finished = True
                            End If
                        Loop Until Finished
                    End If
                End If
            End If

            ' Trim also removes any CR, LF, space or tab left at either end, including text too
            ' short for the loops above.
            Return Text.Trim
        Catch
            Return Text
        End Try
    End Function

    ''' <summary>
    ''' Removes all CRLF lfcr or LF only line breaks, replacing them with spaces, also collapses any multiple spaces into a single space
    ''' </summary>
    ''' <param name="Text">String to compress</param>
    ''' <returns>String with CR LF lfcr replaced with spaces, and multiple space characters removed</returns>
    <Extension()>
    Public Function Compress(ByVal Text As String) As String
        Try
            'CRLF to single space
            Text = Text.Replace(ControlChars.CrLf, " ")
            'LF and CR to single space
            Text = Text.Replace(ControlChars.Lf, " ")
            Text = Text.Replace(ControlChars.Cr, " ")
            Text = Text.Replace(ControlChars.Tab, " ")
            Text = Text.Trim
            'Remove multiple spaces
            If Text.IndexOf("  ") <> -1 Then
                Do
                    ' Each pass halves runs of spaces: four spaces become two, then one.
                    Text = Text.Replace("  ", " ")
                Loop Until Text.IndexOf("  ") = -1
            End If
            Return Text
        Catch
            Return Text
        End Try
    End Function

    ''' <summary>
    ''' Obtain a human-readable string indicating duration of time (days, hours, minutes, seconds)
    ''' </summary>
    ''' <param name="TotalSeconds">Number of seconds for duration to be represented as text</param>
    ''' <returns>Text in the form of x days x hours x mins x secs</returns>
    <Extension()>
    Public Function DurationFromSecondsLong(ByVal TotalSeconds As Long) As String
        ' Under an hour shows minutes and seconds, under a day hours and minutes, otherwise days,
        ' hours and minutes. Example 3725 seconds: 1 hour 2 minutes, the 5 seconds dropped.
        ' Negative input gives "".
        Try
            Dim Days As Integer
            Dim Hours As Integer
            Dim Minutes As Integer
            Dim Seconds As Integer
            Dim DayText As String
            Dim HourText As String
            Dim MinText As String
            Dim SecText As String
            If TotalSeconds < 0 Then Return ""
            Seconds = CInt(Int(TotalSeconds Mod 60)) 'Seconds under a minute
            ' "\" binds tighter than Mod, so this is (TotalSeconds \ 60) Mod 60. Example 90061
            ' seconds: 1 day, 1 hour, 1 minute, 1 second.
            Minutes = CInt(Int(TotalSeconds \ 60 Mod 60)) 'Minutes under a hour
            Hours = CInt(Int(TotalSeconds \ 3600 Mod 24)) 'Hours under a day
            Days = CInt(Int(TotalSeconds \ 3600 \ 24)) 'Days
            ' Singular text only for exactly 1; 0 uses the plural. Each unit text has a space on
            ' both sides, so the result ends with a space.
            If Days = 1 Then DayText = " " & TextStrings.Day & " " Else DayText = " " & TextStrings.Days & " "
            If Hours = 1 Then HourText = " " & TextStrings.Hour & " " Else HourText = " " & TextStrings.Hours & " "
            If Minutes = 1 Then MinText = " " & TextStrings.Min & " " Else MinText = " " & TextStrings.Mins & " "
            If Seconds = 1 Then SecText = " " & TextStrings.Sec & " " Else SecText = " " & TextStrings.Secs & " "
            'Return finished duration value, ignore less significant values if higher value exist (no point saying 3 days 0 hours 2 minutes, might as well be 3 days :) )
            If Days = 0 And Hours = 0 Then
                'Less than 1 hour duration
                Return Minutes & MinText & Seconds & SecText
            ElseIf Days = 0 Then
                'Less than 1 day duration
                Return Hours & HourText & Minutes & MinText
            Else
                'Days or more for duration
                Return Days & DayText & Hours & HourText & Minutes & MinText
            End If
        Catch
            ' A day count beyond Integer range makes CInt overflow; the seconds are then returned
            ' as plain digits.
            Return TotalSeconds.ToString
        End Try
    End Function

    ''' <summary>
    ''' Strips HTML tags (&lt;tags&gt;) from content an returns text with markup removed
    ''' </summary>
    <Extension()>
    Public Function StripHTMLTags(ByVal HTML As String) As String
        Try
            ' "<br>" and "<br />" become CRLF first, ignoring case; "<br/>" without a space is
            ' stripped like any other tag.
            Dim ConvertTextLineBreaksBack = Replace(Replace(HTML, "<br>", ControlChars.CrLf, 1, -1, CompareMethod.Text), "<br />", ControlChars.CrLf, 1, -1, CompareMethod.Text)
            ' ".*?" stops at the first ">" and does not cross a line break, so a tag split over
            ' lines stays; any "<...>" span in plain text is removed too.
            Return Regex.Replace(ConvertTextLineBreaksBack, "<.*?>", "").Trim
        Catch
            Return HTML
        End Try
    End Function

    <Extension()>
    Public Function CompressToBase64String(ByVal text As String) As String
        Try
            Dim textBytes As Byte() = Encoding.Unicode.GetBytes(text)
            Dim mStream As New MemoryStream()
            ' leaveOpen True keeps mStream usable after GZipStream is disposed; disposing writes
            ' the last gzip data, so reading must come after End Using.
            Using gZipStream As New GZipStream(mStream, CompressionMode.Compress, True)
                gZipStream.Write(textBytes, 0, textBytes.Length)
            End Using

            mStream.Position = 0
            Dim compressedData As Byte() = New Byte(CInt(mStream.Length - 1)) {}
            mStream.Read(compressedData, 0, compressedData.Length)

            ' Output layout is 4 bytes holding the uncompressed byte count, then the gzip data;
            ' DecompressFromBase64String sizes its buffer from those 4 bytes.
            Dim gZipBuffer As Byte() = New Byte(compressedData.Length + 3) {}
            Buffer.BlockCopy(compressedData, 0, gZipBuffer, 4, compressedData.Length)
            ' The count is in bytes of UTF-16 text, two per character: "abc" stores 6.
            ' BitConverter uses the machine byte order, the same one the decompress side reads
            ' with.
            Buffer.BlockCopy(BitConverter.GetBytes(textBytes.Length), 0, gZipBuffer, 0, 4)
            Return Convert.ToBase64String(gZipBuffer)
        Catch
            ' On any failure, including Nothing input, the text is returned as given, not
            ' compressed.
            Return text
        End Try
    End Function

    <Extension()>
    Public Function DecompressFromBase64String(ByVal compressedText As String) As String
        Try
            Dim gZipBuffer As Byte() = Convert.FromBase64String(compressedText)
            Using mStream As New MemoryStream()
                ' The first 4 bytes are the length written by CompressToBase64String; only the
                ' bytes after them are gzip data.
                Dim dataLength As Integer = BitConverter.ToInt32(gZipBuffer, 0)
                mStream.Write(gZipBuffer, 4, gZipBuffer.Length - 4)

                Dim buffer As Byte() = New Byte(dataLength - 1) {}
                Dim offset As Integer = 0
                Dim bytesRead As Integer

                mStream.Position = 0
                Using gZipStream As New GZipStream(mStream, CompressionMode.Decompress)
                    Do
                        bytesRead = gZipStream.Read(buffer, offset, buffer.Length - offset)
                        offset += bytesRead
                    Loop While bytesRead > 0 AndAlso offset < buffer.Length
                End Using

                Return Encoding.Unicode.GetString(buffer, 0, offset)
            End Using
        Catch
            ' Invalid Base64, fewer than 4 bytes or bad gzip data all give "".
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Extract keywords/search phrase from a search engine referrer (as string)
    ''' </summary>
    <Extension()>
    Public Function ExtractKeywordsFromReferrer(ByVal Query As String) As String
        Try
            Dim StartPos As Integer
            Dim EndPos As Integer
            Dim Keywords As String = ""

            If Query Is Nothing Then Return ""
            If Query.Length = 0 Then Return ""

            ' With "?" turned into "&", the first parameter can be found by "&name=" like the
            ' rest.
            Query = Query.Replace("?", "&")

            'Google seraches
            StartPos = InStrRev(Query, "&q=")
            If StartPos > 0 Then
                StartPos = StartPos + 3
            Else

                Query = Query.Replace("&s=", "&p=") 'Fix for Yahoo

                StartPos = InStrRev(Query, "&p=")
                If StartPos > 0 Then
                    StartPos = StartPos + 3
                Else

                    Query = Query.Replace("&term=", "&q=") 'Fix for AOL/MSN/more?
                    Query = Query.Replace("&keyword=", "&q=") 'Fix for more?
                    Query = Query.Replace("&kw=", "&q=") 'Fix for more?
                    Query = Query.Replace("&search=", "&q=") 'Fix for AOL/MSN/more?
                    Query = Query.Replace("&domain=", "&q=") 'Fix for Mamma?

                    ' "=" is searched for separately here, so the value starts after the first "="
                    ' following the last "&q".
                    StartPos = InStrRev(Query, "&q")
                    If StartPos > 0 Then
                        StartPos = InStr(StartPos, Query, "=")
                        If StartPos > 0 Then StartPos = StartPos + 1
                    End If
                End If
            End If

            If StartPos > 0 Then
                EndPos = InStr(StartPos, Query, "&")
                ' With no later "&" the value runs to the end of the string.
                If EndPos = 0 Then EndPos = Query.Length + 1
                Keywords = Mid$(Query, StartPos, EndPos - StartPos)
                Keywords = URLDecode(Keywords)
                Keywords = Keywords.Replace("+", " ")
                Keywords = Keywords.ToLower.Trim
                Keywords = Keywords.Replace("""", "")
                Keywords = Keywords.Replace("'", "")
                Keywords = Keywords.Replace("  ", " ")

                'Remove invalid keywords
                If Mid$(Keywords, 1, 7) = "http://" Then Keywords = "" 'Url
                If Mid$(Keywords, 1, 8) = "https://" Then Keywords = "" 'Url
                ' A single word whose first three characters are numeric is dropped.
                If InStr(1, Keywords, " ") = 0 AndAlso IsNumeric(Mid$(Keywords, 1, 3)) Then Keywords = ""
                If Keywords = "false" Then Keywords = "" 'Seems to be returned by a browser setting/plugin?
                If Mid$(Keywords, 1, 1) = "{" Then Keywords = "" 'Seems to be returned by router pages, eg google redirect error
                ' Proper case applies only to text with a space, so single words stay lower case.
                If Keywords.Length > 1 AndAlso Keywords.Contains(" ") Then
                    Keywords = StrConv(Keywords, VbStrConv.ProperCase)
                End If
                ' This case-sensitive check relies on the proper case step: "cache:abc red shoes"
                ' becomes "Cache:abc Red Shoes", then "Red Shoes".
                If Mid$(Keywords, 1, 6) = "Cache:" Then
                    StartPos = InStr(7, Keywords, " ")
                    If StartPos > 0 Then Keywords = Mid$(Keywords, StartPos + 1) Else Keywords = ""
                End If

                'Sanity check validity of keywords (short text with space or dot?)
                If Keywords.Length > 30 Then
                    If Not Keywords.Contains(" ") And Not Keywords.Contains(".") And Not Keywords.Contains(",") Then Keywords = ""
                    'Limit max length (eg. in case some ab*se happens, or unicode bloat)
                    If Keywords.Length > 200 Then Keywords = Mid$(Keywords, 1, 200)
                ElseIf Keywords.Length < 2 Or IsNumeric(Keywords) Then
                    Keywords = "" 'Too short, or numeric?
                End If

            End If
            Return Keywords
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Get date in SQL date format from provided full DateTime
    ''' </summary>
    ''' <param name="ForDate">DateTime to convert to a date string</param>
    ''' <returns>Date component of supplied datetime</returns>
    <Extension()>
    Public Function DateStringSQLFormat(ByVal ForDate As Date) As String
        Return ForDate.ToString("yyyy-MM-dd")
    End Function

    ''' <summary>
    ''' Obtain time string from datetime value
    ''' </summary>
    ''' <param name="ForDateTime">Date time value to convert to time string component</param>
    ''' <returns>Valid SQL time from supplied datetime value as a string</returns>
    <Extension()>
    Public Function TimeStringSQLFormat(ByVal ForDateTime As Date) As String
        Return ForDateTime.ToString("HH:mm:ss")
    End Function

    ''' <summary>
    ''' Obtain both date and time components from a DateTime in SQL server compatible string format
    ''' </summary>
    ''' <param name="ForDateTime">DateTime value to convert to String containing date/time component values</param>
    ''' <returns>String containing date and time portions of supplied DateTime in SQL Compatible format</returns>
    <Extension()>
    Public Function DateAndTimeStringSQLFormat(ByVal ForDateTime As Date) As String
        Return (ForDateTime.ToString("yyyy-MM-dd") & " " & ForDateTime.ToString("HH:mm:ss"))
    End Function

    ''' <summary>
    ''' Indicates whether string contains MarkDown formatting (as per standard MarkDown formatting practices)
    ''' </summary>
    <Extension()>
    Public Function ContainsMarkDown(ByVal Text As String) As Boolean
        Try
            ' Split on LF only; a trailing CR stays and counts toward the length check but is
            ' trimmed in MDLineIsMarkDown.
            Dim Lines As List(Of String) = Text.Split(ControlChars.Lf).ToList
            For Each Line As String In Lines
                If Line.Length > 2 Then
                    If MDLineIsMarkDown(Line) Then Return True
                End If
            Next
            Return False
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Helper method to waste less time when accessing a dictionary
    ''' </summary>
    <Extension()>
    Public Function ItemOrDefault(Of G)(Source As IDictionary(Of String, G), Key As String) As G
        ' Check if the given key is contained in the 
        ' source dictionary.
        If Source.ContainsKey(Key) Then

            ' Access the item (coerced to type G) by its key.
            Return Source(Key)
        End If

        ' Otherwise, the key does not exist, and we must return
        ' the default value for type G.  This will be Nothing
        ' for reference types, or zero, or false for value types.
        Return Nothing
    End Function

    ''' <summary>
    ''' Not an extension. True for Nothing, "" or "chat" and "chatasync" in any case; spaces are not
    ''' trimmed, so " chat" gives False.
    ''' </summary>
    Public Function ChannelIsEmptyOrDefault(Channel As String) As Boolean
        If String.IsNullOrEmpty(Channel) Then
            Return True
        Else
            Return Channel.ToLower = "chat" OrElse Channel.ToLower = "chatasync"
        End If
    End Function

#Region "MarkDown Detection"

    Private Function MDLineIsMarkDown(ByVal Line As String) As Boolean
        Try
            Line = Line.Trim
            If MDHeader(Line) Then Return True
            ' MDRepeatedOnly needs only two characters, so "--" or "==" counts, while
            ' MDHorizontalRule needs three.
            If MDRepeatedOnly(Line, "-") Then Return True
            If MDRepeatedOnly(Line, "=") Then Return True
            If Mid$(Line, 1, 3) = "```" Or Mid$(Line, 1, 3) = "~~~" Then Return True
            If Mid$(Line, 1, 2) = "> " And Line.Length > 2 Then Return True
            If MDHorizontalRule(Line) Then Return True
            Dim LinkStartPos As Integer = Line.IndexOf("[")
            If LinkStartPos <> -1 Then
                If Line.IndexOf("](", LinkStartPos) > LinkStartPos Then Return True
            End If
            If MDEnclosedWith(Line, "*") Then Return True
            If MDEnclosedWith(Line, "**") Then Return True
            If MDEnclosedWith(Line, "_", True) Then Return True
            If MDEnclosedWith(Line, "__", True) Then Return True
            If MDEnclosedWith(Line, "~") Then Return True
            If MDEnclosedWith(Line, "`") Then Return True

            If Line.Contains("|") Then
                ' Spaces are removed so "| :--- |" matches as "|:-".
                Dim LineAlign As String = Line.Replace(" ", "")
                If LineAlign.Contains("|-") Then Return True
                If LineAlign.Contains("|:-") Then Return True
                If LineAlign.Contains("-:|") Then Return True
            End If

            ' Only "1. " is checked as a numbered list start.
            If Mid$(Line, 1, 3) = "1. " AndAlso Line.Length > 3 Then Return True
            Dim StartStr As String = Mid$(Line, 1, 2)
            If StartStr = "- " OrElse StartStr = "* " OrElse StartStr = "+ " Then
                If Line.Length > 2 Then Return True
            End If
            Return False
        Catch
            Return False
        End Try
    End Function

    Private Function MDHeader(ByVal Line As String) As Boolean
        Try
            If Not Line.Contains("#") Then Return False
            For i As Integer = 1 To 6
                Dim Prefix As String = New String("#"c, i) & " "
                ' One to six "#", a space and at least one more character; "## Title" matches when
                ' i is 2, while seven "#" match no prefix.
                If Line.Length > Prefix.Length AndAlso Mid(Line, 1, Prefix.Length) = Prefix Then Return True
            Next
            Return False
        Catch
            Return False
        End Try
    End Function

    Private Function MDHorizontalRule(ByVal Line As String) As Boolean
        Try
            If Line.Length >= 3 Then
                If Line = New String("-"c, Line.Length) Then Return True
                If Line = New String("*"c, Line.Length) Then Return True
                If Line = New String("_"c, Line.Length) Then Return True
            End If
            Return False
        Catch
            Return False
        End Try
    End Function

    Private Function MDRepeatedOnly(ByVal Line As String, ByVal HeadingChar As String) As Boolean
        Try
            ' CChar takes the first character of HeadingChar; the Mid$ check needs at least two of
            ' them at the start.
            If Mid$(Line, 1, 2) = HeadingChar & HeadingChar AndAlso Line = New String(CChar(HeadingChar), Line.Length) Then
                Return True
            Else
                Return False
            End If
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Finds a pair of EncloseChars around text that has a letter or digit, does not start or end
    ''' with a space, and does not start with the marker's first character. IndexOf positions are
    ''' 0-based while Mid$ is 1-based. Example "**bold**": with "*" the block is "*bold" and is
    ''' rejected; with "**" the block is "bold" and is accepted.
    ''' </summary>
    Private Function MDEnclosedWith(ByVal Line As String, ByVal EncloseChars As String, Optional MustHaveSpacesBefore As Boolean = False) As Boolean
        Try
            Dim CCLen As Integer = EncloseChars.Length
            Dim LineLen As Integer = Line.Length
            Dim CurrentPos As Integer = Line.IndexOf(EncloseChars)
            Dim NextPos As Integer
            Dim BlockText As String
            Dim Found As Boolean

            If CurrentPos = -1 Then Return False

            Do
                ' The closing search starts one character past the opening marker, so two markers
                ' side by side never enclose an empty block.
                NextPos = Line.IndexOf(EncloseChars, CurrentPos + CCLen + 1)

                If NextPos <> -1 Then
                    ' Mid$ start CurrentPos + CCLen + 1 is the first character after the opening
                    ' marker; for "*hi*", CurrentPos 0 and NextPos 3 give Mid$(Line, 2, 2) = "hi".
                    BlockText = Mid$(Line, CurrentPos + CCLen + 1, NextPos - (CurrentPos + CCLen))
                    If BlockContainsLetters(BlockText) Then
                        Found = True
                        If MustHaveSpacesBefore Then
                            ' Looks at the character before the opening marker; a marker at
                            ' position 0 has nothing before it and passes.
                            If CurrentPos > 0 AndAlso Mid$(Line, CurrentPos, 1) <> " " Then Found = False
                            ' Looks at the character right after the closing marker; a marker that
                            ' ends the line passes. With this rule "my_var_name" is not emphasis.
                            If NextPos + CCLen < LineLen AndAlso Mid$(Line, NextPos + CCLen + 1, 1) <> " " Then Found = False
                        End If
                        If Found Then
                            'Also: the first character following the first character must not also be "EncloseChars" (eg. *text* is valid, but **not** is not)
                            If Mid$(BlockText, 1, 1) = " " Or Mid$(BlockText, BlockText.Length, 1) = " " Or Mid$(BlockText, 1, 1) = Mid$(EncloseChars, 1, 1) Then
                                Found = False
                                'Reset position and continue searching (if not hit end of line)
                                CurrentPos = NextPos + CCLen + 1
                                ' After a rejected block the search resumes past the closing
                                ' marker, so a later pair on the same line can still match.
                                If CurrentPos >= LineLen Then CurrentPos = -1 Else CurrentPos = Line.IndexOf(EncloseChars, CurrentPos)
                            End If
                        Else
                            ' A pair failing the space rule ends the search for this line.
                            CurrentPos = -1
                        End If
                    Else
                        ' A block with no letter or digit also ends the search for this line.
                        CurrentPos = -1
                    End If
                End If
            Loop Until Found Or CurrentPos = -1 Or NextPos = -1
            Return Found
        Catch
            Return False
        End Try
    End Function

    Private Function BlockContainsLetters(ByVal Block As String) As Boolean
        Try
            If String.IsNullOrEmpty(Block) Then Return False
            For Each Ch As Char In Block
                ' Char.IsLetterOrDigit covers Unicode, so non-Latin letters and digits count.
                If Char.IsLetterOrDigit(Ch) Then Return True
            Next
            Return False
        Catch
            Return False
        End Try
    End Function

#End Region

#End Region

End Module
End Namespace
