' Describes one uploaded file: its name, upload details, raw bytes and pinned/downloading flags,
' with derived values worked out from those fields. The extension drives the preview check. The
' size text is formatted once and cached. Files sort by file name, and the default property
' matches search text against the file name and the uploader names.
Namespace SyveLor
Public Class clsUserUploadedFile
    Implements IComparable(Of clsUserUploadedFile)

    Public FileName As String = ""
    Public HashedFileName As String = ""
    Public URL As String = ""
    Public Dated As Date
    Public LastAccessed As Date
    Public Size As Integer
    Public UploadedByUser As String = ""
    Public UploadedByVisitorName As String = ""
    Public UploadedByVisitor As Boolean
    Public SiteKey As Integer
    Public IsDownloading As Boolean ' we are downloading the image from WhosOnServer
    Public Contents() As Byte
    Public Pinned As Boolean
    Private strSize As String = ""

    ReadOnly Property Extension As String
        Get
            ' LastIndexOf is zero-based and Mid is one-based, so Mid from index+2 starts just
            ' after the dot: "report.pdf" gives index 6 and Mid from 8, which is "pdf". A name
            ' with no dot (-1), or with its only dot first (".env", 0), returns "".
            Dim Length As Integer = FileName.LastIndexOf(".")
            If Length > 0 Then
                Return Mid(FileName, Length + 2)
            Else
                Return ""
            End If
        End Get
    End Property

    ReadOnly Property CanPreview As Boolean
        Get
            ' Lower-casing makes "PDF" and "pdf" match alike.
            Select Case Extension.ToLower
                Case "xlsx", "xls", "csv", "txt", "xml", "md", "docx", "rtf", "pdf", "jpg", "jpeg", "png", "gif", "tif", "tiff", "bmp", "ico", "jfif"
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    ReadOnly Property SizeString As String
        Get
            ' The formatted text is cached in strSize on first read, so a later change to Size is
            ' not reflected.
            If strSize.Length > 0 Then
                Return strSize
            Else
                strSize = FormatFileSize(Size)
                Return strSize
            End If
        End Get
    End Property

    Public Function CompareTo(other As clsUserUploadedFile) As Integer Implements IComparable(Of clsUserUploadedFile).CompareTo

        ' Equal names give 0. Any exception, such as other being Nothing, is logged and also gives
        ' 0.
        Try
            Select Case FileName
                Case other.FileName
                    Return 0
                Case Is > other.FileName
                    Return 1
                Case Else
                    Return -1
            End Select
        Catch
            SystemError("clsUserUploadedFile.CompareTo", "")
            Return 0
        End Try
    End Function

    Default ReadOnly Property Contains(ByVal SearchText As String) As Boolean
        Get
            Try
                ' An empty search matches every file. Otherwise it is an ordinal, case-insensitive
                ' substring test.
                If SearchText.Length = 0 Then Return True
                If FileName.IndexOf(SearchText, StringComparison.OrdinalIgnoreCase) <> -1 Then
                    Return True
                End If
                If UploadedByVisitorName.Length > 0 Then
                    If UploadedByVisitorName.IndexOf(SearchText, StringComparison.OrdinalIgnoreCase) <> -1 Then
                        Return True
                    End If
                End If
                If UploadedByUser.Length > 0 Then
                    If UploadedByUser.IndexOf(SearchText, StringComparison.OrdinalIgnoreCase) <> -1 Then
                        Return True
                    End If
                End If
                Return False
            Catch
                Return False
            End Try
        End Get
    End Property

End Class
End Namespace
