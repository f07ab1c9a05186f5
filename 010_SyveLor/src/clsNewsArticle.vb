' Holds one news article's fields and derives display values from them: a title line, the author's
' address, name and initials, and an avatar URL. Author is expected in the form "Name <address>".
' The address and initials are worked out on first read and kept in private fields once non-empty,
' so later changes to Author do not refresh them. The XML property writes the article as a flat
' <article> block and its setter reads one back; XMLServer reads the same tags through clsXML.
' CompareTo orders articles newest first, so sorting a list puts the latest at the front.
Imports System.Web

Namespace SyveLor
    Public Class clsNewsArticle
        Implements IComparable(Of clsNewsArticle)

        Public PublishedDate As Date
        Public Author As String = ""
        Public ID As String = ""
        Public Title As String = ""
        Public URL As String = ""
        Public IsRead As Boolean
        Public Summary As String = ""
        Public Category As String = ""

        Private strInitials As String = ""
        Private strEmail As String = ""

        ReadOnly Property TitleText As String
            Get
                ' Titles with no space or under 22 characters are joined with the summary. For
                ' example, title "Update" with a 250-character summary gives "Update: " plus the
                ' summary, 258 characters, which is cut to the first 197 plus "...", exactly 200.
                If Title.IndexOf(" ") = -1 Or Title.Length < 22 Then
                    Dim strReturn As String = Title.Trim
                    ' The colon separator is added only when the trimmed title is non-empty, so an
                    ' empty title yields the summary alone.
                    If strReturn.Length > 0 Then strReturn &= ": "
                    strReturn &= Summary
                    If strReturn.Length > 200 Then
                        strReturn = Mid(strReturn, 1, 197) & "..."
                    End If
                    Return strReturn
                Else
                    Return Title
                End If
            End Get
        End Property

        ReadOnly Property AuthorEmail As String
            Get
                Try
                    ' Once the address has been worked out, it is returned without re-reading
                    ' Author.
                    If strEmail.Length > 0 Then Return strEmail

                    Dim intPoint As Integer = Author.IndexOf("<")
                    ' IndexOf is zero-based while Mid is one-based, so Mid from intPoint + 2
                    ' starts just after "<". For "Ann <xyz>", "<" is at 4, Mid from 6 gives
                    ' "xyz>", and the trailing ">" is then dropped. A "<" at position 0 counts as
                    ' no name, and the whole Author is used.
                    If intPoint > 0 Then
                        Dim strAddress As String = Mid(Author, intPoint + 2).Trim
                        If Right(strAddress, 1) = ">" Then strAddress = Mid(strAddress, 1, strAddress.Length - 1).Trim
                        strEmail = strAddress
                    Else
                        strEmail = Author
                    End If
                    Return strEmail
                Catch
                    Return Author
                End Try
            End Get
        End Property

        ReadOnly Property AuthorName As String
            Get
                Try
                    Dim intPoint As Integer = Author.IndexOf("<")
                    ' Mid with length intPoint takes exactly the characters before "<". No "<", or
                    ' "<" as the first character, gives an empty name.
                    If intPoint > 0 Then
                        Return Mid(Author, 1, intPoint).Trim
                    Else
                        Return ""
                    End If
                Catch
                    Return ""
                End Try
            End Get
        End Property

        ReadOnly Property AuthorInitials As String
            Get

                ' Initials are recomputed only while empty, so an author with no usable name is
                ' parsed again on every read.
                If strInitials.Length = 0 Then
                    Dim strSplit() As String = AuthorName.Split(" ")
                    For intCount As Integer = 0 To strSplit.Count - 1
                        If strSplit(intCount).Length > 0 Then
                            Dim strThisInitial As String = Mid(strSplit(intCount), 1, 1).ToUpper
                            ' Words starting with a non-letter are skipped and at most three
                            ' initials are kept: "mary ann de vries" gives "MAD".
                            If [Char].IsLetter(strThisInitial, 0) Then

                                If strInitials.Length < 3 Then
                                    strInitials &= strThisInitial
                                End If
                            End If
                        End If
                    Next
                End If

                Return strInitials
            End Get
        End Property

        ReadOnly Property AuthorGravatarURL As String
            Get
                ' The address is lower-cased and trimmed before hashing, as Gravatar expects. s=50
                ' asks for a 50-pixel image, and d=404 makes the service answer 404 instead of
                ' serving a default picture when none exists.
                Return "https://s.gravatar.com/avatar/" & Globals.MD5Hash(AuthorEmail.ToLower.Trim).ToLower & ".jpg?s=50&d=404"
            End Get
        End Property

        Property XML As String
            Get
                Try
                    Dim sb As New System.Text.StringBuilder
                    sb.AppendLine("<article>")
                    ' ID and Category go in unencoded while the text fields are encoded; the
                    ' setter decodes the same fields the same way.
                    sb.AppendLine(" <id>" & ID & "</id>")
                    sb.AppendLine(" <category>" & Category & "</category>")
                    sb.AppendLine(" <title>" & Title.HTMLEncode & "</title>")
                    sb.AppendLine(" <summary>" & Summary.HTMLEncode & "</summary>")
                    sb.AppendLine(" <author>" & Author.XMLEncode & "</author>")
                    sb.AppendLine(" <url>" & URL.HTMLEncode & "</url>")
                    ' The setter reads this fixed format back with Date.Parse.
                    sb.AppendLine(" <date>" & PublishedDate.ToString("yyyy-MM-dd HH:mm:ss") & "</date>")
                    sb.AppendLine(" <read>" & IsRead.ToString & "</read>")
                    sb.AppendLine("</article>")

                    Return sb.ToString
                Catch
                    Return ""
                End Try
            End Get

            Set(value As String)

                ' Fields are set in order inside one Try. A failure part way, such as an
                ' unparsable date, leaves earlier fields updated and later ones unchanged, and no
                ' error is raised.
                Try
                    ' Auto set fields from XML
                    ID = value.ExtractTag("id")
                    Category = value.ExtractTag("category")
                    Title = value.ExtractTag("title").HTMLDecode
                    Summary = value.ExtractTag("summary").HTMLDecode
                    Author = value.ExtractTag("author").XMLDecode
                    URL = value.ExtractTag("url").HTMLDecode
                    PublishedDate = Date.Parse(value.ExtractTag("date"))
                    IsRead = value.ExtractTag("read").BoolFromString
                Catch

                End Try

            End Set
        End Property

        WriteOnly Property XMLServer As String

            Set(value As String)

                ' clsXML.Extract fills each field by reference. IsRead is not read here, so it
                ' keeps its current value. Decoding follows afterwards to match the encoding the
                ' XML getter applies.
                Dim objXML As New clsXML
                objXML.XML = value

                objXML.Extract(ID, "id", False, False)
                objXML.Extract(Category, "category", False, False)
                objXML.Extract(Title, "title", False, False)
                objXML.Extract(Summary, "summary", False, False)
                objXML.Extract(Author, "author", False, False)
                objXML.Extract(URL, "url", False, False)
                objXML.Extract(PublishedDate, "date")
                Title = Title.HTMLDecode
                Summary = Summary.HTMLDecode
                Author = Author.XMLDecode
                URL = URL.HTMLDecode
            End Set
        End Property

        Public Function CompareTo(ByVal other As clsNewsArticle) As Integer Implements IComparable(Of clsNewsArticle).CompareTo
            ' Newest first
            Try
                ' Later dates return -1 so they sort ahead. A Nothing argument throws on the
                ' property access and is caught, giving 0.
                If PublishedDate = other.PublishedDate Then
                    Return 0
                ElseIf PublishedDate > other.PublishedDate Then
                    Return -1
                Else
                    Return 1
                End If
            Catch
                Return 0
            End Try
        End Function

    End Class

End Namespace
