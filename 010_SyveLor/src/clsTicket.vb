Namespace SyveLor
''' <summary>Single ticket details from Sites.Ticket</summary>
Public Class clsTicket
    Public ID As Integer                       '        Always returned
    Public TicketUID As String = ""            '        Always returned
    Public SiteKey As String = ""              '        Always returned

    Public Site As clsSite

    Public Source As String = ""               '       Source of Ticket Submission
    Public Status As Integer                   '        Returned if !ForSingleTicket
    Public Category As Integer
    Public OpenedOnce As Boolean               '        Returned if !ForSingleTicket
    Public CreatedByUser As String = ""        '        Username created By
    Public RequestedUser As String = ""        '        Username Requested From
    Public RequestedDept As String = ""        '        Dept Requested From
    Public RequestedSkillID As Long            '        SkillID Requested From
    Public AssignedByUser As String = ""       '        Username Assigned to the Ticket
    Public TakenByUser As String = ""          '        Username Taken by
    Public TakenByDept As String = ""          '        Dept Taken by
    Public TakenBySkillID As Integer           '        Skill Taken by
    Public VisitorName As String = ""          '        Customers Name if track or chat
    Public VisitorCompany As String = ""       '        Customers Company if track
    Public VisitorCountry As String = ""       '        Customers Country if Track
    Public VisitorEmail As String = ""         '        Customers Email if Track
    Public VisitorTimeZone As Integer          '        Customers Timezone if Chat
    Public VisitorIP As String = ""            '        Customers IP if Chat
    Public VisitorUserName As String = ""      '        Site profiled Customers Username
    Public VisitorVisitNo As Integer           '        Customers Visit Number
    Public VisitorChatUID As String = ""       '        Chatted with this UID
    Public TelephoneNo As String = ""          '        Telephone number
    Public TelephoneType As String = ""        '        Telephone type
    Public Important As Boolean                '        If ticket is important
    Public LowImportance As Boolean            '        If ticket is low importance
    Public IsPrivate As Boolean                '        If ticket is private
    Public Priority As Integer                 '        Ticket Priority
    Public Importance As Integer               '        Ticket Importance
    Public Dated As Date                       '        When ticket was created
    Public DueDate As Date                     '        When ticket is due to be resolved
    Public LastResponse As Date                '        When last response was on this ticket
    Public LastVisitorResponse As Date         '        When last response was on this ticket from visitor
    Public LastResponseDigest As String = ""
    Public ResponseCount As Integer
    Public ClosedDate As Date                  '        When ticket was closed
    Public Topic As String = ""                '        Ticket Topic if track
    Public Subject As String = ""              '        Ticket Subject if track
    Public AttachmentNames As String = ""      '        Attachment names
    Public Mime As String = ""                 '        Mime attachment body
    Public HTML As String = ""                 '        HTML version of the ticket
    Public Notes As String = ""                '        Ticket Notes
    Public CCEmails As String = ""             '        CC Emails
    ''' <summary>Collection of responses</summary>
    Public Responses As New List(Of clsTicketResponse)


    ''' <summary>
    ''' Linear search that returns the first response with this ID, or Nothing when none matches.
    ''' </summary>
    Public Function GetResponseByID(ByVal ResponseID As Integer) As clsTicketResponse

        Try
            For Each Response In Responses
                If Response.ResponseID = ResponseID Then
                    Return Response
                End If
            Next
            Return Nothing
        Catch
            SystemError("clsTicket.GetResponseByID", "")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Adds a response to the collection
    ''' </summary>
    ''' <param name="Text">Items from the server relating to this response</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddResponse(Text As String) As clsTicketResponse

        Try
            Dim Items = Text.Split(vbTab)

            ' Field 0 is not read here, and fields 1 to 11 map in order onto the properties below,
            ' so a line needs at least 12 tab-separated fields.
            Dim Response = GetResponseByID(Items(1).IntFromString)
            ' A response with the same ID is updated in place, so a repeated line never creates a
            ' duplicate.
            If Response Is Nothing Then
                Response = New clsTicketResponse
                Response.ResponseID = Items(1).IntFromString
                ' The new response joins the list only after its fields are parsed below.
            End If

            ' Date.Parse follows the current culture. An unparsable date or too few fields ends in
            ' the catch, which returns Nothing.
            Response.Dated = Date.Parse(Items(2))
            Response.FromUserName = Items(3)
            Response.Source = Items(4)
            Response.IsPrivate = Items(5).BoolFromString
            Response.IsSent = Items(6).BoolFromString
            Response.IsFromUser = Items(7).BoolFromString
            Response.IsClosed = Items(8).BoolFromString
            Response.Rating = Items(9).IntFromString
            Response.HasAttachments = Items(10).BoolFromString
            Response.CC = Items(11)
            If GetResponseByID(Response.ResponseID) Is Nothing Then Responses.Add(Response)

            Return Response

        Catch
            SystemError("clsTicket.AddResponse", "")
            Return Nothing
        End Try

    End Function

    Public Function UpdateResponses(ByRef strData As String) As Boolean

        Try
            ' Clearing first makes the list hold only the responses in strData, because
            ' AddResponse would otherwise merge them into old entries.
            Responses.Clear()
            ' Responses are separated by ESC (character 27). For example, "a<ESC><ESC>b<ESC>"
            ' splits into four segments, and two of them are non-empty.
            Dim ResponseLines = strData.Split(vbEsc)
            For intLoop = 0 To ResponseLines.Count - 1
                ' Empty segments, such as the one after a trailing separator, are skipped.
                If ResponseLines(intLoop).Length <> 0 Then AddResponse(ResponseLines(intLoop))
            Next
            ' AddResponse handles its own errors, so a bad line is dropped and this still returns
            ' True.
            Return True
        Catch
            SystemError("clsTicket.UpdateResponses", "")
            Return False
        End Try

    End Function

End Class
End Namespace
