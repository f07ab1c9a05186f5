' Turns one escape-delimited visit record into a visitor's detail fields, a list of pages viewed
' and a list of submitted form variables, and renders them as a standalone HTML page.
' clsVisitDetail.Update fills the public fields that HTML, PagesTable and FormFieldsTable later
' read, so Update has to run before HTML gives anything useful. Before page URLs and alert text
' can be built, Update finds the site through the Visitor or Visit reference, or uses a Site set
' directly. clsVisitor keeps a visitor's live state and derives display values from it: the last
' page URL, the browser name and version, the visitor type and the location.
Imports System.Text
Imports System.Linq
Imports System.Net

Namespace SyveLor
  ''' <summary>
  ''' Holds the parsed detail of one visit; most values are public fields rewritten in place by each
  ''' call to Update.
  ''' </summary>
  Public Class clsVisitDetail

    ' New empty class
    Public Sub New(ByVal ForSiteKey As String, ByVal ForIP As String, ByVal ForUserName As String)
      SiteKey = ForSiteKey
      IP = ForIP
      UserName = ForUserName
      FormVariables = New List(Of clsVisitDetailFormVar)
      PagesViewed = New List(Of clsVisitDetailPage)
    End Sub

    ''' <summary>
    ''' The four address parts are joined with single spaces, and empty parts are not skipped:
    ''' street "1 Main St" with zip "12345" and no city or country gives "1 Main St  12345 ".
    ''' </summary>
    ReadOnly Property ContactAddress() As String
      Get
        Dim StrResult As String

        Try
          StrResult = ContactStreet + " " + ContactCity + " " + ContactZip + " " + ContactCountry
        Catch
          StrResult = ""
        End Try

        Return StrResult
      End Get

    End Property

    ' Amend existing class with update
    Public Sub Update(ByRef Data As String, Optional ByVal ForChat As Boolean = False)
      Dim aryResult() As String
      Dim aryPagesPart() As String
      Dim aryFormVarPart() As String
      Dim aryFieldData() As String
      Dim asLocation() As String
      Dim intPosition As Integer
      Dim strLocation As String
      Dim strTemp As String
      Dim objPage As clsVisitDetailPage
      Dim intPageDot As Integer
      Dim intCounter As Integer
      Dim objFile As clsVisitDetailFormVar
      Dim strSiteUrl As String

      Try
        If Data.Length = 0 Then Return
        aryResult = Data.Split(vbEsc)
        ' The code reads the fields by fixed position from 1 onward and never reads field 0; field
        ' 22 is read further down, and only when a Site is known.
        aryFieldData = aryResult.ToStringFromArray(0).Split(ControlChars.Tab)
        aryPagesPart = aryResult.ToStringFromArray(1).Split(Chr(13))
        aryFormVarPart = aryResult.ToStringFromArray(2).Split(Chr(13))
        intPosition = 0
        strLocation = ""

        IP = aryFieldData.ToStringFromArray(1).Trim()
        DNS = aryFieldData.ToStringFromArray(2).Trim()
        UserName = aryFieldData.ToStringFromArray(3).Trim()
        ' The location field has the form Country|City|Region|Organization|lat,long. When it is
        ' empty, the earlier location values stay in place.
        strLocation = aryFieldData.ToStringFromArray(4)
        If strLocation.Length > 0 Then
          asLocation = strLocation.Split("|"c)
          Country = asLocation.ToStringFromArray(0)
          City = asLocation.ToStringFromArray(1)
          Region = asLocation.ToStringFromArray(2)
          Organization = asLocation.ToStringFromArray(3)
          strTemp = asLocation.ToStringFromArray(4)
          ' "51.5,-0.12" gives intPosition 4, so Lattitude is "51.5" and Longitude is "-0.12". A
          ' missing comma, or a comma in the first position, clears both.
          intPosition = strTemp.IndexOf(",")
          If intPosition > 0 Then
            Lattitude = strTemp.Substring(0, intPosition)
            Longitude = strTemp.Substring(intPosition + 1)
          Else
            Lattitude = ""
            Longitude = ""
          End If
        End If
        ' If the DNS begins with a bracket this is the contact name
        If Mid(DNS, 1, 1) = "(" Then
          intPosition = DNS.IndexOf(")")
          If intPosition > 0 Then
            ContactName = DNS.Substring(1, intPosition - 1)
            DNS = Mid(DNS, intPosition + 2).Trim()
          End If
        Else
          ContactName = ""
        End If
        VisitNumber = aryFieldData.ToStringFromArray(5).IntFromString()
        AlertNumber = aryFieldData.ToStringFromArray(6).IntFromString()
        Browser = aryFieldData.ToStringFromArray(7)
        OperatingSystem = aryFieldData.ToStringFromArray(8)
        Spider = aryFieldData.ToStringFromArray(9).BoolFromString()
        SearchEngine = aryFieldData.ToStringFromArray(10)
        Referrer = aryFieldData.ToStringFromArray(11)
        ReferrerQuery = aryFieldData.ToStringFromArray(12)
        Keywords = ReferrerQuery.ExtractKeywordsFromReferrer()
        SessionStarted = aryFieldData.ToStringFromArray(13).DateFromString()
        Hacker = aryFieldData.ToStringFromArray(14).BoolFromString()
        ClickFraud = aryFieldData.ToStringFromArray(15).BoolFromString()
        ThisVisitCost = aryFieldData.ToStringFromArray(16).SngFromString()
        ThisVisitRevenue = aryFieldData.ToStringFromArray(17).SngFromString()
        Prospect = aryFieldData.ToStringFromArray(18).BoolFromString()
        Chatted = aryFieldData.ToStringFromArray(19).BoolFromString()
        Customer = aryFieldData.ToStringFromArray(20).BoolFromString()
        Invited = aryFieldData.ToStringFromArray(21).BoolFromString()
        ' Field 22 is skipped here; it holds the prospect type value that Site turns into headings
        ' further down.
        Visits = aryFieldData.ToStringFromArray(23).IntFromString()
        FirstVisitDate = aryFieldData.ToStringFromArray(24).DateFromString()
        FirstReferrer = aryFieldData.ToStringFromArray(25)
        FirstAlertNumber = aryFieldData.ToStringFromArray(26)
        If FirstReferrer.Length > 0 Then
          ' Check its a valid web page
          If Mid(FirstReferrer, 1, 4).ToLower <> "http" Then
            FirstReferrer = ""
          End If
        End If
        TotalCost = aryFieldData.ToStringFromArray(27).SngFromString()
        TotalRevenue = aryFieldData.ToStringFromArray(28).SngFromString()
        ' Stops the contact name being overwritten by dns when contactname is missing, to make chat colors consistent across pages
        If ContactName.Length = 0 Then ContactName = aryFieldData.ToStringFromArray(29)
        ContactEmail = aryFieldData.ToStringFromArray(30)
        ContactCompany = aryFieldData.ToStringFromArray(31)
        ContactTelephone = aryFieldData.ToStringFromArray(32)
        ContactUpdated = aryFieldData.ToStringFromArray(33).DateFromString()
        ' When no company was sent, the geolocated organization is used in its place; that may be
        ' the value from an earlier Update if this record had no location field.
        If ContactCompany.Length = 0 Then ContactCompany = Organization
        ContactNotes = aryFieldData.ToStringFromArray(34)
        Language = aryFieldData.ToStringFromArray(35)
        LanguageTranslating = aryFieldData.ToStringFromArray(36).BoolFromString()
        OrganizationIsOwn = aryFieldData.ToStringFromArray(37).BoolFromString()
        ContactFax = aryFieldData.ToStringFromArray(38)
        ContactStreet = aryFieldData.ToStringFromArray(39)
        ContactCity = aryFieldData.ToStringFromArray(40)
        ContactZip = aryFieldData.ToStringFromArray(41)
        ContactCountry = aryFieldData.ToStringFromArray(42)
        ContactWebSite = aryFieldData.ToStringFromArray(43)
        ' String representation of the Site properties
        strSiteUrl = ""
        ' The Visitor's site comes first, then the Visit's. If neither is set, any Site assigned
        ' earlier is used. If Site is Nothing, the three alert and prospect strings keep their
        ' earlier values and strSiteUrl stays "", so each PageURL is only the page name.
        If Not Visitor Is Nothing Then
          Site = Visitor.Site
        ElseIf Not Visit Is Nothing Then
          Site = Visit.Site
        End If
        If Not Site Is Nothing Then
          AlertDescription = Site.AlertDescription(AlertNumber)
          ProspectTypes = Site.ProspectTypeHeadings(aryFieldData.ToStringFromArray(22).IntFromString())
          FirstAlertDescription = Site.AlertDescription(Me.FirstAlertNumber.IntFromString())
          ' Validate site url
          strSiteUrl = Site.Domain
          If Mid(strSiteUrl, 1, 4).ToLower <> "http" Then strSiteUrl = "http://" + strSiteUrl
          ' Make sure it ends with a forward slash
          If Mid(strSiteUrl, strSiteUrl.Length, 1) <> "/" Then strSiteUrl += "/"
        End If
        ' Pages
        intCounter = 0
        ' Splitting a string gives at least one element, so PagesViewed is cleared and rebuilt on
        ' every Update that passes the empty check; blank lines are skipped.
        If aryPagesPart.Count() > 0 Then
          PagesViewed.Clear()
          For intCounter = 0 To aryPagesPart.GetUpperBound(0)
            If aryPagesPart(intCounter).Length > 0 Then
              objPage = New clsVisitDetailPage
              ' Remove the date before sending the result to the output stream
              aryFieldData = aryPagesPart(intCounter).Split(ControlChars.Tab)
              ' The first tab field is a date and a time separated by a space: "D 10:15:00" gives
              ' intPageDot 1, and Mid from 3 leaves "10:15:00" for VTimeValue. With no space, or a
              ' space at the start, the whole field is passed on.
              intPageDot = aryFieldData(0).IndexOf(" ")
              If intPageDot > 0 Then aryFieldData(0) = Mid(aryFieldData(0), intPageDot + 2)
              objPage.PageTime = Globals.VTimeValue(aryFieldData(0))
              objPage.PageName = aryFieldData.ToStringFromArray(1)
              objPage.PageTitle = aryFieldData.ToStringFromArray(2)
              objPage.PageStatus = aryFieldData.ToStringFromArray(3).IntFromString()
              ' Only status codes below 400 get a link URL, so error pages keep an empty PageURL;
              ' a status that read as 0 still gets one.
              If objPage.PageStatus < 400 Then
                objPage.PageURL = strSiteUrl + objPage.PageName
              End If
              PagesViewed.Add(objPage)
            End If
          Next
        End If
        ' Form Variables
        If aryFormVarPart.Count() > 0 Then
          FormVariables.Clear()
          For intCounter = 0 To aryFormVarPart.GetUpperBound(0)
            If aryFormVarPart(intCounter).Length > 0 Then
              objFile = New clsVisitDetailFormVar
              aryFieldData = aryFormVarPart(intCounter).Split(ControlChars.Tab)
              ' Form name is optional
              If aryFieldData.ToStringFromArray(1).Length > 0 _
              Or aryFieldData.ToStringFromArray(2).Length > 0 Then
                objFile.FormName = aryFieldData.ToStringFromArray(0)
                objFile.FieldName = aryFieldData.ToStringFromArray(1)
                objFile.FieldValue = aryFieldData.ToStringFromArray(2)
                FormVariables.Add(objFile)
              End If
            End If
          Next
        End If
      Catch ex As Exception
        SystemError("clsVisitDetail.Update", "")
      End Try

    End Sub

    ''' <summary>
    ''' Builds a full HTML document with inline CSS. The Line and Link helpers HTML-encode each
    ''' value, while captions are written as they are. Lines with blank values are left out, and the
    ''' page and form variable tables come last.
    ''' </summary>
    ReadOnly Property HTML() As String
      Get
        Dim strResult As String
        Dim aryResult As New StringBuilder

        Try
          aryResult.AppendLine("<!DOCTYPE html>")
          aryResult.AppendLine("<html>")
          aryResult.AppendLine("<head>")
          aryResult.AppendLine("<title>Visit Detail</title>")
          aryResult.AppendLine("<style>")
          aryResult.AppendLine("  html {border:none;}")
          aryResult.AppendLine("  body {border:0;margin:0;color: #303030;font-family:" + Globals.ChatFont + ";font-size:75%;background-color:White;}")
          aryResult.AppendLine("  a:link {color:#0B0B61;text-decoration:none;}")
          aryResult.AppendLine("  .container {padding:10px;}")
          aryResult.AppendLine("  .separator {margin-left:5px;padding-bottom:5px;margin-top:10px;border-bottom:1px Solid #e6e6e6;}")
          aryResult.AppendLine("  .header {font-weight:bold;color:#666666;font-size:100%;margin-bottom:15px;margin-left:5px;padding-bottom:3px;border-bottom:1px Solid #e6e6e6;}")
          aryResult.AppendLine("  .fieldheader {font-weight:bold;float:left;padding-left:5px;padding-bottom:3px;width:130px;min-width:100px;}")
          aryResult.AppendLine("  .fieldvalue {float:left;padding-bottom:3px;width:200px;white-space: nowrap;}")
          aryResult.AppendLine("  .fieldright {text-align:right;}")
          aryResult.AppendLine("  .fieldline {clear:both;padding-bottom:5px;}")
          aryResult.AppendLine("  .pagescontainer {clear:both;padding-left:4px;padding-top:5px;}")
          aryResult.AppendLine("  .pages {border-collapse:collapse;font-size:85%;}")
          aryResult.AppendLine("  .pagesheader {color:#999999;}")
          aryResult.AppendLine("  .pagesvalue {width:65px;text-align:right;}")
          aryResult.AppendLine("</style>")
          aryResult.AppendLine("</head>")
          aryResult.AppendLine("<body>")
          aryResult.AppendLine("<div class='container'>")
          ' The DNS text used in the heading may have had a "(name)" prefix moved into ContactName
          ' by Update.
          aryResult.AppendLine("<div class='header'>Visit Detail For " + WebUtility.HtmlEncode(DNS) + "</div>")
          ' Visit detail
          aryResult.AppendLine(Line("DNS", DNS))
          aryResult.AppendLine(Line("Started", SessionStarted.ToLongDateString + " " + SessionStarted.ToLongTimeString))
          If Me.UserName.Length > 0 Then
            aryResult.AppendLine(Line("Username", Me.UserName))
          End If
          aryResult.AppendLine(Line("Country", Country))
          aryResult.AppendLine(Line("Location", City))
          If Language.Length > 0 Then aryResult.Append(Line("Language", Language))
          ' The organization is shown as a link to a Google search for its URL-encoded name.
          If Organization.Length > 0 Then aryResult.AppendLine(Link("Organization", "http://www.google.com/?q=" + Organization.URLEncode(), Organization))
          aryResult.AppendLine(Line("Visit Number", VisitNumber.ToString + " Of " + Visits.ToString))
          If AlertDescription.Length > 0 Then aryResult.AppendLine(Line("Entry Alert", AlertDescription))
          If SearchEngine.Length > 0 Then aryResult.AppendLine(Line("Search Engine", SearchEngine))
          If Referrer.Length > 0 Then
            ' With empty link text, Link shows the full referrer URL plus query string; if that
            ' does not start with "http", it becomes a plain line.
            aryResult.AppendLine(Link("Referrer", Referrer + ReferrerQuery, ""))
            If Keywords.Length > 0 Then aryResult.AppendLine(Line("Keywords", Keywords))
          End If
          ' The first referrer is shown only for returning visits, and only if it passed the
          ' "http" check in Update.
          If VisitNumber > 1 Then
            If FirstReferrer.Length > 0 Then
              aryResult.AppendLine(Link("First Referrer", FirstReferrer, ""))
              If FirstAlertDescription.Length > 0 Then aryResult.AppendLine(Line("First Entry Alert", FirstAlertDescription))
            End If
          End If
          If OperatingSystem.Length > 0 Then aryResult.AppendLine(Line("Operating System", OperatingSystem + " (" + Browser + ")"))
          ' These contact lines are added unconditionally, but Line returns "" for blank values,
          ' so an empty field adds only a newline.
          aryResult.AppendLine(Line("Contact Name", ContactName))
          aryResult.AppendLine(Line("Email Address", ContactEmail))
          aryResult.AppendLine(Line("Company Name", ContactCompany))
          aryResult.AppendLine(Line("Telephone", ContactTelephone))
          aryResult.AppendLine(Line("Fax", ContactFax))
          aryResult.AppendLine(Line("Address", ContactStreet + " " + ContactCity + " " + ContactZip + " " + ContactCountry))
          aryResult.AppendLine(Line("Web Site", ContactWebSite))
          aryResult.AppendLine(Line("Notes", ContactNotes))
          If Spider Then aryResult.AppendLine(Line("Spider", "Yes"))
          If Invited Then aryResult.AppendLine(Line("Invited", "Yes"))
          If Chatted Then aryResult.AppendLine(Line("Chatted", "Yes"))
          If ProspectTypes.Length > 0 Then aryResult.AppendLine(Line("Prospect", ProspectTypes))
          ' Revenue for this visit is shown only for customers, whereas the cost and total figures
          ' appear whenever they are above zero.
          If Customer Then
            aryResult.AppendLine(Line("Customer", "Yes"))
            aryResult.AppendLine(Line("Revenue", ThisVisitRevenue.ToString()))
          End If
          If ThisVisitCost > 0 Then aryResult.AppendLine(Line("This Visit Cost", ThisVisitCost.ToString()))
          If TotalCost > 0 Then aryResult.AppendLine(Line("Total Cost", TotalCost.ToString()))
          If TotalRevenue > 0 Then aryResult.AppendLine(Line("Total Revenue", TotalRevenue.ToString()))
          ' Pages Viewed
          aryResult.AppendLine(PagesTable())
          aryResult.AppendLine(FormFieldsTable())
          aryResult.AppendLine("</body></html>")

          strResult = aryResult.ToString()
        Catch
          SystemError("clsVisitDetail.HTML", "")
          strResult = ""
        End Try

        Return strResult
      End Get
    End Property

    ''' <summary>
    ''' Numbers the rows from 1 in PagesViewed order and shows each page time in short time format;
    ''' the page name is encoded, and PageURL and PageTitle are not used here.
    ''' </summary>
    Private Function PagesTable() As String
      Dim strResult As String
      Dim aryResult As StringBuilder
      Dim objPage As clsVisitDetailPage
      Dim intCounter As Integer

      Try
        aryResult = New StringBuilder
        aryResult.AppendLine("<div class='separator'></div>")
        aryResult.AppendLine("<div class='pagescontainer'>")
        aryResult.AppendLine("<table class='pages' border='0'>")
        aryResult.AppendLine("<tr class='pagesheader'><td>No</td><td width='60px'>Time</td><td>Page</td></tr>")
        ' intCounter starts at its default of 0, so the first row is numbered 1.
        For Each objPage In PagesViewed
          intCounter += 1
          aryResult.AppendLine("<tr><td>" + intCounter.ToString() + "</td>")
          aryResult.AppendLine("<td>" + objPage.PageTime.ToShortTimeString() + "</td>")
          aryResult.AppendLine("<td>" + WebUtility.HtmlEncode(objPage.PageName) + "</td>")
          aryResult.AppendLine("</tr>")
        Next
        aryResult.AppendLine("</table></div>")
        strResult = aryResult.ToString()
      Catch
        SystemError("clsVisitDetail.PagesTable", "")
        strResult = ""
      End Try

      Return strResult
    End Function

    ''' <summary>
    ''' Writes the separator, the table opening and the header row only when the first form variable
    ''' is met, so with no variables those elements are left out.
    ''' </summary>
    Private Function FormFieldsTable() As String
      Dim strResult As String
      Dim aryResult As StringBuilder
      Dim objFile As clsVisitDetailFormVar
      Dim blnStarted As Boolean

      Try
        aryResult = New StringBuilder
        For Each objFile In FormVariables
          If Not blnStarted Then
            aryResult.AppendLine("<div class='separator'></div>")
            aryResult.AppendLine("<div class='pagescontainer'>")
            aryResult.AppendLine("<table class='pages' border='0'>")
            aryResult.AppendLine("<tr class='pagesheader'><td>Form Name</td><td>Field Name</td><td>Value</td></tr>")
            blnStarted = True
          End If
          aryResult.AppendLine("<tr><td>" + WebUtility.HtmlEncode(objFile.FormName) + "</td><td>" + WebUtility.HtmlEncode(objFile.FieldName) + "</td><td>" + WebUtility.HtmlEncode(objFile.FieldValue) + "</td></tr>")
        Next
        aryResult.AppendLine("</table></div>")
        strResult = aryResult.ToString()
      Catch
        SystemError("clsVisitDetail.FormFieldstable", "")
        strResult = ""
      End Try

      Return strResult
    End Function

    ''' <summary>
    ''' A value that is empty or only whitespace returns "", which lets callers pass optional fields
    ''' without checking them first. The caption goes in as is and the value is HTML-encoded.
    ''' </summary>
    Private Function Line(ByVal FieldName As String, ByVal Value As String) As String
      Dim strResult As String

      If Value.Trim.Length > 0 Then
        strResult = "<div class='fieldline'><div class='fieldheader'>" + FieldName + ":</div><div class='fieldvalue'>" + WebUtility.HtmlEncode(Value) + "</div></div>"
      Else
        strResult = ""
      End If

      Return strResult
    End Function

    Private Function Link(ByVal FieldName As String, ByVal URL As String, ByVal TextLink As String) As String

      If TextLink.Length = 0 Then TextLink = URL
      If Mid(URL, 1, 4).ToLower <> "http" Then Return Line(FieldName, TextLink)
      Return "<div class='fieldline'><div class='fieldheader'>" + FieldName + ":</div><div class='fieldvalue'><a href='" + WebUtility.HtmlEncode(URL) + "'>" + WebUtility.HtmlEncode(TextLink) + "</a></div></div>"

    End Function

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy, so the clone shares the PagesViewed and FormVariables
    ''' lists with the original, and an Update on either one clears and refills them for both.
    ''' </summary>
    Function Clone() As clsVisitDetail
      Return DirectCast(Me.MemberwiseClone(), clsVisitDetail)
    End Function

    ''' <summary>
    ''' Visitor and Visit are read only in Update, where they are used to find Site.
    ''' </summary>
    Public Visitor As clsVisitor
    Public ChattingVisitor As clsChattingVisitor
    Public Visit As clsVisitList
    Public Site As clsSite
    Public AlertDescription As String = ""
    Public AlertNumber As Integer
    Public Browser As String = ""
    Public Chatted As Boolean
    Public City As String = ""
    Public ClickFraud As Boolean
    Public ContactCity As String = ""
    Public ContactCompany As String = ""
    Public ContactCountry As String = ""
    Public ContactEmail As String = ""
    Public ContactFax As String = ""

    ''' <summary>
    ''' The name of the person
    ''' </summary>
    Public ContactName As String = ""
    Public ContactNotes As String = ""
    Public ContactStreet As String = ""
    Public ContactTelephone As String = ""
    Public ContactUpdated As Date
    Public ContactWebSite As String = ""
    Public ContactZip As String = ""
    Public Country As String = ""
    Public CrmID As String = ""
    Public CrmType As String = ""
    Public Customer As Boolean
    Public DNS As String = ""
    Public FirstAlertDescription As String = ""
    ''' <summary>
    ''' Kept as text and converted to an integer only when the alert description is looked up.
    ''' </summary>
    Public FirstAlertNumber As String = ""
    Public FirstReferrer As String = ""
    Public FirstVisitDate As Date
    Public FormVariables As List(Of clsVisitDetailFormVar)
    Public Hacker As Boolean
    Public Invited As Boolean
    Public IP As String = ""
    Public IsDirty As Boolean
    Public IsNew As Boolean
    Public Keywords As String = ""
    Public Language As String = ""
    Public LanguageTranslating As Boolean
    Public Lattitude As String = ""
    Public Location As String = ""
    Public Longitude As String = ""
    Public OperatingSystem As String = ""
    Public Organization As String = ""
    Public OrganizationIsOwn As Boolean
    Public PagesViewed As List(Of clsVisitDetailPage)
    Public Prospect As Boolean
    Public ProspectTypes As String = ""
    Public Referrer As String = ""
    Public ReferrerQuery As String = ""
    Public Region As String = ""
    Public SearchEngine As String = ""
    Public SessionStarted As Date
    Public SiteKey As String
    Public SiteName As String = ""
    Public Spider As Boolean
    Public ThisVisitCost As Single
    Public ThisVisitRevenue As Single
    Public TotalCost As Single
    Public TotalRevenue As Single

    ''' <summary>
    ''' Username for authenitcation
    ''' </summary>
    Public UserName As String = ""
    Public VisitNumber As Integer
    Public VisitorKey As String = ""
    Public Visits As Integer
  End Class
  ''' <summary>
  ''' One row of the pages viewed list. Update sets every field except PageSSL, which keeps its
  ''' default of False.
  ''' </summary>
  Public Class clsVisitDetailPage
    Public PageName As String = ""
    Public PageStatus As Integer
    Public PageTime As Date
    Public PageTitle As String = ""
    Public PageURL As String = ""
    Public PageSSL As Boolean = False
  End Class
  ''' <summary>
  ''' One submitted form field; Update creates these only when FieldName or FieldValue is not empty.
  ''' </summary>
  Public Class clsVisitDetailFormVar
    Public FieldName As String = ""
    Public FieldValue As String = ""
    Public FormName As String = ""
  End Class

  ''' <summary>
  ''' Holds the live tracking state of one visitor, along with display properties derived from those
  ''' fields.
  ''' </summary>
  Public Class clsVisitor

    Public ReadOnly Property LastPageURL() As String
      Get
        Dim strResult As String = ""

        If Not Site Is Nothing Then
          If LastPageSSL Then strResult = "https://" Else strResult = "http://"
          strResult += Site.Domain
          If Mid(strResult, strResult.Length, 1) <> "/" Then strResult += "/"
          strResult += LastPage
        End If

        Return strResult
      End Get
    End Property

    Public Site As clsSite
    Public AlertNumber As Integer
    Public AlertsBefore As Integer
    Public BrowserVersion As String = ""
    Public BrowserText As String = ""
    Public ChattedBefore As Boolean
    Public Chatting As Boolean
    Public ChattingTo As String = ""
    Public City As String = ""
    Public Company As String = ""
    Public Cost As Single
    Public CountryCode As String = ""
    Public CountryName As String = ""
    Public Customer As Boolean
    Public CustomerNew As Boolean
    Public Dns As String = ""
    Public DnsGroup As String = ""
    Public DNSText As String = ""
    Public Email As String = ""
    Public FirstAlert As Integer
    Public FirstPage As String = ""
    Public FirstReferer As String = ""
    Public FirstVisit As Date
    Public FormNames As List(Of String)
    Public FormVarData As List(Of String)
    Public FormVarNames As List(Of String)
    Public FriendlyName As String = ""
    Public GridGroup As String = ""
    Public GridKey As String = ""
    Public Inactive As Boolean
    Public Invited As Boolean
    Public IP As String = ""
    Public IsDirty As Boolean
    Public IsNew As Boolean
    Public HasNewPageView As Boolean
    Public LastBytes As Long
    Public LastDateTime As Date
    Public LastFormFrmName As String = ""
    Public LastFormVarData As String = ""
    Public LastFormVarName As String = ""
    Public LastPage As String = ""
    Public PreviousPage As String = "" ' Page viewed before the last one
    Public LastPageDateTime As Date
    Public LastPageSSL As Boolean
    Public LastPageTitle As String = ""
    Public LastStatus As Integer
    Public LastSubStatus As Integer
    Public LastTimeTaken As Integer
    Public LastTitle As String = ""
    Public MatchedRules As List(Of Guid)
    Public NewVisitor As Boolean
    Public NotMoving As Boolean
    Public Number As Integer
    Public OpSys As String = ""
    Public OrganisationIsOwn As Boolean
    Public OrganisationName As String = ""
    Public OrgUid As String = ""
    Public Pages As Integer
    Public Polling As Boolean
    Public Prospect As Boolean

    Public ProspectHeadings As String = ""
    Public ProspectNew As Boolean
    Public ProspectTypes As Integer
    Public ProspectTypesPrev As Integer
    Public Referrer As String = ""
    Public Revenue As Single
    Public SearchEngine As String = ""
    Public SessionStarted As Date
    Public SiteKey As String = ""
    Public Spider As Boolean
    Public Telephone As String = ""
    Public UserName As String = ""
    Public VisitNumber As Integer
    Public WaitingForCallBack As Boolean
    ''' <summary>
    ''' The parsed visit detail for this visitor; clsVisitDetail.Update can take its Site from the
    ''' Visitor it references.
    ''' </summary>
    Public VisitDetail As clsVisitDetail

    ''' <summary>
    ''' Flag to deternmine when file is being updated/inserted
    ''' </summary>
    Public VisitDetailUpdated As Boolean

    ''' <summary>
    ''' Same but for chatting screen
    ''' </summary>
    ''' <remarks>The flag prevents multiple requests while the file doesn't exist</remarks>
    Public VisitDetailForChatUpdated As Boolean

    Private strBrowser As String

    Public TodayProspectCountUpdated As Boolean

    Public TodayCustomerCountUpdated As Boolean

    Enum VistorTypes
      Unknown
      NewVisitor
      Returning
      Prospect
      Customer
      Invited
      Chatting
    End Enum

    ''' <summary>
    ''' "Chrome 120.0" has its space at 6, so BrowserVersion becomes Mid from 8, "120.0", and the
    ''' browser is "Chrome". A value with no space, or a space at the start, is stored whole and
    ''' leaves BrowserVersion as it was.
    ''' </summary>
    Public Property Browser() As String
      Get
        Return strBrowser
      End Get

      Set(ByVal value As String)
        Dim intPosition As Integer
        intPosition = value.IndexOf(" ")
        If intPosition > 0 Then
          Me.BrowserVersion = Mid(value, intPosition + 2)
          strBrowser = Mid(value, 1, intPosition)
        Else
          strBrowser = value
        End If
      End Set
    End Property

    ''' <summary>
    ''' "cart.aspx?id=5" has its "?" at 9, and Mid(…, 1, 9) gives "cart.aspx". A "?" in the first
    ''' position is not treated as a query string.
    ''' </summary>
    Public ReadOnly Property LastPageWithoutQueryString() As String
      Get
        Dim strPage As String

        If Me.LastPage.Length > 0 Then
          Dim intQuerystring As Integer
          intQuerystring = Me.LastPage.IndexOf("?")
          If intQuerystring > 0 Then
            strPage = Mid(Me.LastPage, 1, intQuerystring)
          Else
            strPage = Me.LastPage
          End If
        Else
          strPage = ""
        End If
        Return strPage
      End Get
    End Property

    ''' <summary>
    ''' Adds the friendly name in the same "(name) dns" form that clsVisitDetail.Update splits
    ''' apart, and does not add it again when Dns already starts with "(".
    ''' </summary>
    Public ReadOnly Property NameAndDNS() As String
      Get
        If FriendlyName.Length > 0 Then
          If Mid(Me.Dns, 1, 1) <> "(" Then
            Return "(" + FriendlyName + ") " + Me.Dns
          Else
            Return Me.Dns
          End If
        Else
          Return Me.Dns
        End If
      End Get
    End Property


    ''' <summary>
    ''' The first flag that is set wins, in this order: Chatting, Invited, Customer, Prospect, then
    ''' a visit number above 1. Everything else, visit number 0 included, counts as NewVisitor, so
    ''' Unknown is never returned. The enum is returned as an Integer.
    ''' </summary>
    Public ReadOnly Property VisitorType() As Integer
      Get
        If Me.Chatting Then
          Return VistorTypes.Chatting
        ElseIf Me.Invited Then
          Return VistorTypes.Invited
        ElseIf Me.Customer Then
          Return VistorTypes.Customer
        ElseIf Me.Prospect Then
          Return VistorTypes.Prospect
        ElseIf Me.VisitNumber > 1 Then
          Return VistorTypes.Returning
        Else
          Return VistorTypes.NewVisitor
        End If
      End Get
    End Property
    ''' <summary>
    ''' String description of type
    ''' </summary>
    Public ReadOnly Property VisitorTypeName() As String
      Get
        ' The order here is not the same as in VisitorType: WaitingForCallBack comes first and
        ' Prospect is checked before Customer. Only a visit number of exactly 1 counts as new, so
        ' 0 gives the returning text.
        Dim strResult As String
        Try
          If Me.WaitingForCallBack Then
            strResult = TextStrings.CallBack
          ElseIf Me.Chatting Then
            strResult = TextStrings.Chatting
          ElseIf Me.Invited Then
            strResult = TextStrings.Invited
          ElseIf Me.Prospect Then
            strResult = TextStrings.Prospect
          ElseIf Me.Customer Then
            strResult = TextStrings.Customer
          Else
            If Me.VisitNumber = 1 Then
              strResult = TextStrings.NewVisitor
            Else
              strResult = TextStrings.Returning
            End If
          End If
        Catch
          strResult = ""
        End Try
        Return strResult
      End Get
    End Property
    ''' <summary>
    ''' Country "France" with city "Paris" gives "France (Paris)"; with no city, only the country
    ''' name is returned.
    ''' </summary>
    Public ReadOnly Property Location() As String
      Get
        If City.Length > 0 Then
          Return Me.CountryName + " (" + Me.City + ")"
        Else
          Return Me.CountryName
        End If
      End Get
    End Property

    Public Function Clone() As clsVisitor
      Return DirectCast(Me.MemberwiseClone(), clsVisitor)
    End Function

    ''' <summary>
    ''' Creates all four lists and sets SessionStarted to the current local time, which later data
    ''' can overwrite. Site stays Nothing, so LastPageURL returns "" until a Site is assigned.
    ''' </summary>
    Public Sub New()
      MatchedRules = New List(Of Guid)
      FormNames = New List(Of String)
      FormVarData = New List(Of String)
      FormVarNames = New List(Of String)
      Me.SessionStarted = Now
    End Sub
  End Class

End Namespace
