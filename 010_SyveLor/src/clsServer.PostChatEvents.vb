Imports System.Threading

Namespace SyveLor
Partial Public Class clsServer

#Region "Events"

    ''' <summary>
    ''' Popup kinds exposed on the server, numbered 0 to 4. clsEventNotification nests its own
    ''' ePopupType, a separate type, whose first five members use the same names and numbers, so
    ''' converting through the integer value keeps the meaning.
    ''' </summary>
    Public Enum ePopupType
        PopupTypeNewVisitor = 0
        PopupTypeProspect = 1
        PopupTypeCustomer = 2
        PopupTypeVisitorLeftMessage = 3
        PopupTypeNewTicket = 4
    End Enum

    ''' <summary>
    ''' Operator presence states numbered 0 to 3. Code that stores or transmits the integer depends
    ''' on these exact values.
    ''' </summary>
    Public Enum opStatus
        OnLine = 0
        Busy = 1
        BeRightBack = 2
        Away = 3
    End Enum

#Region "Visitor Events"

    ''' <summary>
    ''' Every Post/Fire pair in this region follows the same pattern. When blnSyncEvents is set, the
    ''' Fire method is queued through SyncContext.Post and the argument travels as the post state
    ''' object; otherwise it runs at once on the calling thread. Any exception thrown while posting
    ''' or while firing directly is swallowed, so the caller never sees event delivery fail.
    ''' </summary>
    Private Sub PostChatLineReceived(ByVal ForChattingVisitor As clsChattingVisitor)
        Try
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireChatLineReceived, ForChattingVisitor)
            Else
                FireChatLineReceived(ForChattingVisitor)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' On Error Resume Next catches an exception thrown by a handler. Execution then resumes after
    ''' RaiseEvent, which means handlers later in the invocation list are not run for that event.
    ''' </summary>
    Private Sub FireChatLineReceived(ByVal ForChattingVisitor As clsChattingVisitor)
        On Error Resume Next
        RaiseEvent ChatLineReceived(Me, ForChattingVisitor)
    End Sub

    ''' <summary>
    ''' Same post-or-call pattern as PostChatLineReceived; the event is
    ''' ChatOperatorPreviousLinesReceived.
    ''' </summary>
    Private Sub PostOperatorPreviousChatLinesReceived(ByVal ForChattingVisitor As clsChattingVisitor)
        Try
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireOperatorPreviousChatLinesReceived, ForChattingVisitor)
            Else
                FireOperatorPreviousChatLinesReceived(ForChattingVisitor)
            End If
        Catch
        End Try
    End Sub

    Private Sub FireOperatorPreviousChatLinesReceived(ByVal ForChattingVisitor As clsChattingVisitor)
        On Error Resume Next
        RaiseEvent ChatOperatorPreviousLinesReceived(Me, ForChattingVisitor)
    End Sub

    ''' <summary>
    ''' Same post-or-call pattern; raises ChatUpdated with the visitor passed in.
    ''' </summary>
    Private Sub PostChatUpdated(ByVal ForChattingVisitor As clsChattingVisitor)
        Try
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireChatUpdated, ForChattingVisitor)
            Else
                FireChatUpdated(ForChattingVisitor)
            End If
        Catch
        End Try
    End Sub

    Private Sub FireChatUpdated(ByVal ForChattingVisitor As clsChattingVisitor)
        On Error Resume Next
        RaiseEvent ChatUpdated(Me, ForChattingVisitor)
    End Sub

    ''' <summary>
    ''' Carries only the chat UID string rather than a visitor object, so handlers must resolve the
    ''' chat themselves.
    ''' </summary>
    Private Sub PostChatUIDUpdated(ByVal ForChatUID As String)
        Try
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireChatUIDUpdated, ForChatUID)
            Else
                FireChatUIDUpdated(ForChatUID)
            End If
        Catch
        End Try
    End Sub

    Private Sub FireChatUIDUpdated(ByVal ForChatUID As String)
        On Error Resume Next
        RaiseEvent ChatUIDUpdated(Me, ForChatUID)
    End Sub

    ''' <summary>
    ''' Same pattern as PostChatUIDUpdated; only the UID of the removed chat is delivered.
    ''' </summary>
    Private Sub PostChatUIDDeleted(ByVal ForChatUID As String)
        Try
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireChatUIDDeleted, ForChatUID)
            Else
                FireChatUIDDeleted(ForChatUID)
            End If
        Catch
        End Try
    End Sub

    Private Sub FireChatUIDDeleted(ByVal ForChatUID As String)
        On Error Resume Next
        RaiseEvent ChatUIDDeleted(Me, ForChatUID)
    End Sub

    ''' <summary>
    ''' Same post-or-call pattern; raises ChatSurveyUpdated.
    ''' </summary>
    Private Sub PostChatSurveyUpdated(ByVal ForChattingVisitor As clsChattingVisitor)
        Try
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireChatSurveyUpdated, ForChattingVisitor)
            Else
                FireChatSurveyUpdated(ForChattingVisitor)
            End If
        Catch
        End Try
    End Sub

    Private Sub FireChatSurveyUpdated(ByVal ForChattingVisitor As clsChattingVisitor)
        On Error Resume Next
        RaiseEvent ChatSurveyUpdated(Me, ForChattingVisitor)
    End Sub

    ''' <summary>
    ''' Same post-or-call pattern; raises ChatPreviewUpdated.
    ''' </summary>
    Private Sub PostChatPreviewUpdated(ByVal ForChattingVisitor As clsChattingVisitor)
        Try
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireChatPreviewUpdated, ForChattingVisitor)
            Else
                FireChatPreviewUpdated(ForChattingVisitor)
            End If
        Catch
        End Try
    End Sub

    Private Sub FireChatPreviewUpdated(ByVal ForChattingVisitor As clsChattingVisitor)
        On Error Resume Next
        RaiseEvent ChatPreviewUpdated(Me, ForChattingVisitor)
    End Sub

    ''' <summary>
    ''' Same post-or-call pattern; raises ChatUploadComplete.
    ''' </summary>
    Private Sub PostChatUploadComplete(ByVal ForChattingVisitor As clsChattingVisitor)
        Try
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireChatUploadComplete, ForChattingVisitor)
            Else
                FireChatUploadComplete(ForChattingVisitor)
            End If
        Catch
        End Try
    End Sub

    Private Sub FireChatUploadComplete(ByVal ForChattingVisitor As clsChattingVisitor)
        On Error Resume Next
        RaiseEvent ChatUploadComplete(Me, ForChattingVisitor)
    End Sub

    ''' <summary>
    ''' The event raised by the matching Fire method is VisitorDetailUpdated, not an event named
    ''' after this method.
    ''' </summary>
    Private Sub PostVisitDetailReceived(ByVal ForVisitor As clsVisitor)
        Try
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireVisitDetailReceived, ForVisitor)
            Else
                FireVisitDetailReceived(ForVisitor)
            End If
        Catch
        End Try
    End Sub

    Private Sub FireVisitDetailReceived(ByVal ForVisitor As clsVisitor)
        On Error Resume Next
        RaiseEvent VisitorDetailUpdated(Me, ForVisitor)
    End Sub

    ''' <summary>
    ''' Same post-or-call pattern for a chatting visitor; raises ChatVisitDetailUpdated.
    ''' </summary>
    Private Sub PostChatVisitDetailUpdated(ByVal ForChattingVisitor As clsChattingVisitor)
        Try
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireChatVisitDetailUpdated, ForChattingVisitor)
            Else
                FireChatVisitDetailUpdated(ForChattingVisitor)
            End If
        Catch
        End Try
    End Sub

    Private Sub FireChatVisitDetailUpdated(ByVal ForChattingVisitor As clsChattingVisitor)
        On Error Resume Next
        RaiseEvent ChatVisitDetailUpdated(Me, ForChattingVisitor)
    End Sub

    ''' <summary>
    ''' Takes a clsVisitList; the Fire method raises VisitListDetailUpdated.
    ''' </summary>
    Private Sub PostVisitListDetailReceived(ByVal ForVisit As clsVisitList)
        Try
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireVisitListDetailReceived, ForVisit)
            Else
                FireVisitListDetailReceived(ForVisit)
            End If
        Catch
        End Try
    End Sub

    Private Sub FireVisitListDetailReceived(ByVal ForVisit As clsVisitList)
        On Error Resume Next
        RaiseEvent VisitListDetailUpdated(Me, ForVisit)
    End Sub

    ''' <summary>
    ''' No payload exists here, so Nothing is posted as the state. The Fire method ignores it and
    ''' sends EventArgs.Empty to handlers.
    ''' </summary>
    Private Sub PostChatCannedResponsesReceived()
        Try
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireChatCannedResponsesReceived, Nothing)
            Else
                FireChatCannedResponsesReceived()
            End If
        Catch
        End Try
    End Sub

    Private Sub FireChatCannedResponsesReceived()
        On Error Resume Next
        RaiseEvent ChatCannedResponsesReceived(Me, System.EventArgs.Empty)
    End Sub

#End Region

#Region "Document Events"

    ''' <summary>
    ''' Document events follow the same post-or-call pattern, passing the clsUserUploadedFile
    ''' through to handlers.
    ''' </summary>
    Private Sub PostDocumentDownloaded(ByVal ForFile As clsUserUploadedFile)
        Try
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireDocumentDownloaded, ForFile)
            Else
                FireDocumentDownloaded(ForFile)
            End If
        Catch
        End Try
    End Sub

    Private Sub FireDocumentDownloaded(ByVal ForFile As clsUserUploadedFile)
        On Error Resume Next
        RaiseEvent DocumentDownloaded(Me, ForFile)
    End Sub

    ''' <summary>
    ''' Same pattern as PostDocumentDownloaded; raises DocumentUploaded.
    ''' </summary>
    Private Sub PostDocumentUploaded(ByVal ForFile As clsUserUploadedFile)
        Try
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireDocumentUploaded, ForFile)
            Else
                FireDocumentUploaded(ForFile)
            End If
        Catch
        End Try
    End Sub

    Private Sub FireDocumentUploaded(ByVal ForFile As clsUserUploadedFile)
        On Error Resume Next
        RaiseEvent DocumentUploaded(Me, ForFile)
    End Sub

#End Region

#Region "Structure Events"

    ''' <summary>
    ''' Passes the site whose chat search results arrived; FireChatSearchReceived raises
    ''' ChatSearchReceived.
    ''' </summary>
    Private Sub PostChatSearchReceived(ByVal ThisSite As clsSite)
        Try
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireChatSearchReceived, ThisSite)
            Else
                FireChatSearchReceived(ThisSite)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern; the site is handed to FireVisitListReceived, which raises VisitListReceived.
    ''' </summary>
    Private Sub PostVisitListReceived(ByVal ThisSite As clsSite)
        Try
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireVisitListReceived, ThisSite)
            Else
                FireVisitListReceived(ThisSite)
            End If
        Catch
        End Try
    End Sub

    Private Sub FireChatSearchReceived(ByVal ThisSite As clsSite)
        On Error Resume Next
        RaiseEvent ChatSearchReceived(Me, ThisSite)
    End Sub

    Private Sub FireVisitListReceived(ByVal ThisSite As clsSite)
        On Error Resume Next
        RaiseEvent VisitListReceived(Me, ThisSite)
    End Sub

#End Region

#Region "Report Events"

    ''' <summary>
    ''' Same post-or-call pattern; the report result set goes straight to ReportReceived handlers.
    ''' </summary>
    Private Sub PostReportReceived(ByVal ThisResults As clsUserReportResultSet)
        Try
            If blnSyncEvents Then
                SyncContext.Post(AddressOf FireReportReceived, ThisResults)
            Else
                FireReportReceived(ThisResults)
            End If
        Catch
        End Try
    End Sub

    Private Sub FireReportReceived(ByVal ThisResults As clsUserReportResultSet)
        On Error Resume Next
        RaiseEvent ReportReceived(Me, ThisResults)
    End Sub

#End Region

#End Region

End Class

#Region "clsBotFeedback"
''' <summary>
''' Plain data holder for feedback about a bot reply. Its string fields start as empty strings, so
''' readers do not need a Nothing check unless a caller assigns Nothing.
''' </summary>
Public Class clsBotFeedback
    Public ThisSite As clsSite
    Public ChatUID As String = ""
    Public Source As Integer
    Public Status As Integer
    Public Message As String = ""
    Public BetterMessage As String = ""
End Class
#End Region

#Region "clsEventNotification"
''' <summary>
''' Describes one popup notification: its kind, display text and link. Text and Link default to
''' empty strings.
''' </summary>
Public Class clsEventNotification

#Region "Class Variables"
    ''' <summary>
    ''' ePopupType here resolves to the enum nested in this class, not to clsServer.ePopupType.
    ''' </summary>
    Public PopupType As ePopupType
    Public Text As String = ""
    Public Link As String = ""
#End Region

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Extends the server's five popup kinds with chat, transfer, wait, missed, callback, whisper
    ''' and error kinds. Values run 0 to 13 without gaps, and PopupTypeOther jumps to 99.
    ''' </summary>
    Public Enum ePopupType
        PopupTypeNewVisitor = 0
        PopupTypeProspect = 1
        PopupTypeCustomer = 2
        PopupTypeVisitorLeftMessage = 3
        PopupTypeNewTicket = 4
        PopupTypeNewChat = 5
        PopupTypeMonitorRequest = 6
        PopupTypeChatTransfer = 7
        PopupTypeChatWaited30 = 8
        PopupTypeChatWaited60 = 9
        PopupTypeChatMissed = 10
        PopupTypeChatCallback = 11
        PopupTypeChatWhisper = 12
        PopupTypeError = 13
        PopupTypeOther = 99
    End Enum
End Class
#End Region

#Region "clsVisitorRemovedInfo"
''' <summary>
''' Identifies a removed visitor by its site and key.
''' </summary>
Public Class clsVisitorRemovedInfo
    Public Site As clsSite
    Public VisitorKey As String
End Class

#End Region

#Region "clsEventChatRequest"
''' <summary>
''' Data for an incoming chat request, covering ordinary, auto-accepted and transferred chats.
''' TransferMessage defaults to an empty string.
''' </summary>
Public Class clsEventChatRequest

    Public Connection As Integer
    Public FromSite As clsSite
    Public VisitorName As String = ""
    Public Department As String = ""
    Public IsAutoAccept As Boolean
    Public IsTransfer As Boolean
    Public TransferMessage As String = ""
End Class
#End Region

#Region "clsStringEncryptor"
''' <summary>
''' Wraps one TripleDES provider whose key and IV are derived once in the constructor. Derivation is
''' deterministic, so equal plaintext always gives equal ciphertext, and text encrypted by one
''' instance decrypts with any other instance.
''' </summary>
Public Class clsStringEncryptor

    Private ReadOnly TripleDes As New System.Security.Cryptography.TripleDESCryptoServiceProvider

    ''' <summary>
    ''' Encodes the text as UTF-16, encrypts it and returns Base64. For example, "ab" becomes 4
    ''' bytes, is padded to one 8-byte block, and comes back as 12 Base64 characters. Any failure is
    ''' reported through SystemError and yields an empty string.
    ''' </summary>
    Public Function EncryptString(ByVal plaintext As String) As String
        Try
            Dim plaintextbytes() As Byte = System.Text.Encoding.Unicode.GetBytes(plaintext)
            Dim encryptedstream As New System.IO.MemoryStream()
            Using encryptor As New System.Security.Cryptography.CryptoStream(encryptedstream, TripleDes.CreateEncryptor, System.Security.Cryptography.CryptoStreamMode.Write)
                encryptor.Write(plaintextbytes, 0, plaintextbytes.Length)
                ' FlushFinalBlock writes the padded last block, so the stream must be flushed
                ' before ToArray reads it; otherwise the output would be short.
                encryptor.FlushFinalBlock()
                EncryptString = Convert.ToBase64String(encryptedstream.ToArray)
            End Using
        Catch
            Call SystemError("clsEncryptor.encryptstring", "")
            EncryptString = ""
        End Try
    End Function

    ''' <summary>
    ''' Reverses EncryptString. Input that is not valid Base64, or that fails padding checks, throws
    ''' inside the Try; the failure is reported and an empty string is returned.
    ''' </summary>
    Public Function DecryptString(ByVal encryptedtext As String) As String
        Try
            Dim encryptedbytes() As Byte = Convert.FromBase64String(encryptedtext)
            Dim decryptedstream As New System.IO.MemoryStream()
            ' In Write mode the decryptor pushes plaintext bytes into decryptedstream as
            ' ciphertext is written. The flush that follows strips the padding.
            Using decryptor As New System.Security.Cryptography.CryptoStream(decryptedstream, TripleDes.CreateDecryptor, System.Security.Cryptography.CryptoStreamMode.Write)
                decryptor.Write(encryptedbytes, 0, encryptedbytes.Length)
                decryptor.FlushFinalBlock()
                DecryptString = System.Text.Encoding.Unicode.GetString(decryptedstream.ToArray)
            End Using
        Catch
            Call SystemError("clsEncryptor.DecryptString", "")
            DecryptString = ""
        End Try
    End Function

    ''' <summary>
    ''' Hashes the key text's UTF-16 bytes with SHA-1, which gives 20 bytes, then resizes the digest
    ''' to the requested length. For a 24-byte key the array grows and its last 4 bytes are zero.
    ''' For the 8-byte IV only the first 8 digest bytes are kept. Returns Nothing on failure.
    ''' </summary>
    Private Function TruncateHash(ByVal key As String, ByVal length As Integer) As Byte()
        Try
            Using sha1CryptoServiceProvider As New System.Security.Cryptography.SHA1CryptoServiceProvider
                Dim plainBytes() As Byte = System.Text.Encoding.Unicode.GetBytes(key)
                Dim keyBytes() As Byte = sha1CryptoServiceProvider.ComputeHash(plainBytes)
                ReDim Preserve keyBytes(length - 1)
                TruncateHash = keyBytes
            End Using
        Catch
            Call SystemError("clsEncryptor.TruncateHash", "")
            TruncateHash = Nothing
        End Try
    End Function

    ''' <summary>
    ''' On Error Resume Next lets construction finish even if either assignment throws, such as when
    ''' TruncateHash returns Nothing.
    ''' </summary>
    Public Sub New()
        On Error Resume Next
        Dim strKey As String = "<ENCRYPTION_KEY>"
        ' KeySize is in bits, so dividing by 8 gives the byte count: the provider's default 192
        ' bits becomes 24.
        TripleDes.Key = TruncateHash(strKey, TripleDes.KeySize \ 8)
        ' BlockSize of 64 bits gives an 8-byte IV.
        TripleDes.IV = TruncateHash("", TripleDes.BlockSize \ 8)
    End Sub

End Class
#End Region

End Namespace
