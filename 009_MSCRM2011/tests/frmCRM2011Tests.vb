Imports Microsoft.Xrm.Sdk

''' <summary>
''' frmCRM2011 under the stand-in host, on Xvfb. No CRM server can be had here, so the log-in
''' fails; for the jobs behind it, a CRM double in memory is put where the log-in leaves its
''' proxy, and answers the requests the jobs queue.
''' </summary>
Public Class frmCRM2011Tests
    Const Name As String = "Dynamics 2011"
    ''' <summary>
    ''' A visitor record linked to nothing; its FriendlyName is expected to become a lead's first
    ''' and last name and its Domain to go into the lead's subject.
    ''' </summary>
    Const Visitor As String = "CRMID=;CRMType=;Company=;Email=ann@example.com;FriendlyName=Ann Lee;Domain=example.com;UserName="
    ''' <summary>
    ''' The chat as key=value pairs; the tests expect the note's subject to be built from
    ''' OperatorName and Domain.
    ''' </summary>
    Const Chat As String = "ChatUID=c1;ChatStarted=2026-12-15 10:30;ChatFinished=2026-12-15 10:40;OperatorName=Op;VisitorName=Ann;Text=hello;UserName=;Domain=example.com;IP=127.0.0.1"

    ''' <summary>
    ''' Each test runs frmCRM2011's assembly in its own PluginRun, with its own console lines and
    ''' application-data folder.
    ''' </summary>
    Private Shared Function Start() As PluginRun
        Return New PluginRun(GetType(frmCRM2011).Assembly)
    End Function

    ''' <summary>
    ''' Puts the double where DoLogin leaves its proxy and marks the plug-in logged in, then sends the
    ''' settings, whose Login starts the worker that runs the queue.
    ''' </summary>
    Private Shared Sub UseCrm(ByVal Run As PluginRun, ByVal Crm As CrmDouble, Optional ByVal Xml As String = "")
        ' The form is found by type among this run's open forms, and each Form call searches
        ' again.
        Dim MSD As MSD2011 = PluginRun.Field(Run.Form(Of frmCRM2011), "_MSD").GetValue(Run.Form(Of frmCRM2011))
        PluginRun.Field(MSD, "CRM").SetValue(MSD, Crm)
        MSD.Ready = True
        ' The last settings field holds the organization, the domain and the AppSettings XML,
        ' split by "|"; an empty Xml still keeps the second separator.
        Run.Send("UpdatePluginSettings", Name, "ann", "secret", "http://127.0.0.1:" & PluginRun.ClosedPort(), "Org|CORP|" & Xml)
    End Sub

    ''' <summary>A control of the form by its name.</summary>
    Private Shared Function Ctl(Of T As Control)(ByVal Form As Form, ByVal Name As String) As T
        ' Controls.Find with True also searches nested containers; Single fails if the name
        ' matches no control or more than one.
        Return CType(Form.Controls.Find(Name, True).Single, T)
    End Function

    ''' <summary>Runs Action on the plug-in's UI thread, as a user's click would.</summary>
    Private Shared Sub OnForm(ByVal Form As Form, ByVal Action As Action)
        ' Invoke waits for the action to finish, so the test reads its effects right after, and an
        ' exception thrown there comes back to the test.
        Form.Invoke(Action)
    End Sub

    <Fact>
    Public Sub AttachSaysReadyOnce()
        Using Run = Start()
            ' Half a second for any second ready line to appear, which the exact comparison below
            ' would reject.
            Threading.Thread.Sleep(500)
            Assert.Equal({"NotifyPluginReady" & vbTab & Name}, Run.Lines)
        End Using
    End Sub

    <Fact>
    Public Sub SettingsAreSentOnAndAnUnreachableServerIsANetworkError()
        Dim Port As Integer = PluginRun.ClosedPort()
        ' Each of the three settings is expected to come back below as a configuration change.
        Dim Xml As String = "<AppSettings><SearchTypeList><string>lead</string><string>contact</string></SearchTypeList>" &
            "<ContactAreaOff>true</ContactAreaOff><ChatCreatesIncident>true</ChatCreatesIncident></AppSettings>"
        Using Run = Start()
            ' The URL ends in a slash, yet the service address and MainURL below are expected with
            ' a single slash before their paths.
            Run.Send("UpdatePluginSettings", Name, "ann", "secret", "http://127.0.0.1:" & Port & "/", "Org|CORP|" & Xml)
            Dim Err As String = Run.WaitFor("NotifyPluginError" & vbTab & Name & vbTab & "NetworkError" & vbTab)
            Assert.Contains("http://127.0.0.1:" & Port & "/Org/XRMServices/2011/Organization.svc", Err)
            ' The third tab-separated field, after the event and the plug-in name, is the
            ' setting's value.
            Dim Changes = Run.Lines.Where(Function(L) L.StartsWith("PluginConfigurationChange")).Select(Function(L) L.Split(vbTab)(2))
            ' The expected order is the order of the settings in the XML.
            Assert.Equal({"@SEARCHLISTTYPES:lead,contact", "@CRMNOCONTACTS", "@CRMCHATSAVE"}, Changes)
            ' The record page address is the settings URL plus main.aspx, with placeholders for
            ' the entity type and the record id.
            Assert.Equal("http://127.0.0.1:" & Port & "/main.aspx?etc={type}&id={{crmid}}&pagetype=entityrecord", Run.Form(Of frmCRM2011).MainURL)

            ' Settings sent again log in again: here the CRM double answers a search.
            Threading.Thread.Sleep(500)
            Dim Crm As New CrmDouble
            Crm.Add("contact", "firstname", "Ann", "lastname", "Lee")
            ' UseCrm rewires the proxy after the failed log-in and sends the settings again.
            UseCrm(Run, Crm)
            Run.Send("SearchContactClicked", "contact", "lee")
            Assert.NotNull(Run.WaitFor("PluginSearchResult"))
            ' Settings short of their fields are an error.
            Run.Send("UpdatePluginSettings", Name, "ann", "secret", "http://127.0.0.1:" & Port & "/", "Org")
            ' "Org" alone has no "|" parts to read, and the error's detail is expected to start
            ' with "Index".
            Assert.NotNull(Run.WaitFor("NotifyPluginError" & vbTab & Name & vbTab & "NetworkError" & vbTab & "Index"))
        End Using
    End Sub

    <Fact>
    Public Sub SettingsForAnotherPluginAreLeftAlone()
        Using Run = Start()
            Run.Send("UpdatePluginSettings", "Other", "ann", "secret", "http://127.0.0.1:" & PluginRun.ClosedPort(), "Org|CORP|")
            Threading.Thread.Sleep(1000)
            ' After a second, the ready line is still the only one.
            Assert.Equal({"NotifyPluginReady" & vbTab & Name}, Run.Lines)
        End Using
    End Sub

    <Fact>
    Public Sub VisitorIsFoundAmongTheAccountsByEmail()
        Dim Crm As New CrmDouble
        Dim Account = Crm.Add("account", "name", "Example Ltd", "emailaddress1", "ann@example.com", "telephone1", "555 0100")
        Using Run = Start()
            UseCrm(Run, Crm)
            Run.Send("ContactFromWhosOn", Visitor)
            Dim Line As String = Run.WaitFor("ContactFromPlugin")
            Assert.Contains("CRMID=" & Account.Id.ToString & ";CRMType=account", Line)
            ' This plug-in is expected to put the account's name in Company.
            Assert.Contains("Company=Example Ltd", Line)
            Assert.Contains("Phone=555 0100", Line)
        End Using
    End Sub

    <Fact>
    Public Sub LinkedRecordIsFetchedAndADeletedOneIsUnlinked()
        Dim Crm As New CrmDouble
        Dim Contact = Crm.Add("contact", "firstname", "Ann", "lastname", "Lee", "telephone1", "555 0100")
        Using Run = Start()
            UseCrm(Run, Crm)
            Run.Send("ContactFromWhosOn", "CRMID=" & Contact.Id.ToString & ";CRMType=contact;Email=ann@example.com")
            ' The CRMID names a stored contact, so its FriendlyName comes from that record's first
            ' and last name.
            Assert.Contains("FriendlyName=Ann Lee", Run.WaitFor("ContactFromPlugin"))
            ' A new Guid names no stored record, so CrmDouble answers the fetch with the
            ' does-not-exist fault.
            Run.Send("ContactFromWhosOn", "CRMID=" & Guid.NewGuid.ToString & ";CRMType=contact;Email=gone@example.com")
            ' The reply starts straight at Email, so the unknown CRMID and CRMType are expected to
            ' be dropped.
            Assert.NotNull(Run.WaitFor("ContactFromPlugin" & vbTab & "Email=gone@example.com"))
        End Using
    End Sub

    <Fact>
    Public Sub NewVisitorIsCreatedAsALeadAndAKnownOneUpdated()
        Dim Crm As New CrmDouble
        Using Run = Start()
            UseCrm(Run, Crm)
            Run.Send("UpdateContactClicked", Visitor)
            Dim Line As String = Run.WaitFor("ContactFromPlugin")
            ' The store was empty, so its one record is the lead the click created.
            Dim Lead As Entity = Crm.Records.Single
            Assert.Equal({"lead", "Ann", "Lee", "Visitor on website example.com"}, {Lead.LogicalName, Lead("firstname"), Lead("lastname"), Lead("subject")})
            Assert.Contains("CRMID=" & Lead.Id.ToString & ";CRMType=lead", Line)
            ' The second click carries the lead's CRMID and a new email, so it updates the lead
            ' instead of creating one.
            Run.Send("UpdateContactClicked", "CRMID=" & Lead.Id.ToString & ";CRMType=lead;Company=;Email=ann@example.org;FriendlyName=Ann Lee;Domain=example.com")
            ' The reply is expected to list CRMID, CRMType, Domain and Email in that order.
            Assert.NotNull(Run.WaitFor("ContactFromPlugin" & vbTab & "CRMID=" & Lead.Id.ToString & ";CRMType=lead;Domain=example.com;Email=ann@example.org"))
            ' Lead is the stored entity itself, so the update shows on it.
            Assert.Equal("ann@example.org", Lead("emailaddress1"))
        End Using
    End Sub

    <Fact>
    Public Sub SearchReturnsTheMatchesOrQueryFailed()
        Dim Crm As New CrmDouble
        Dim Contact = Crm.Add("contact", "firstname", "Ann", "lastname", "Lee", "emailaddress1", "ann@example.com")
        Using Run = Start()
            UseCrm(Run, Crm)
            Run.Send("SearchContactClicked", "contact", "lee")
            Dim Line As String = Run.WaitFor("PluginSearchResult")
            Assert.StartsWith("PluginSearchResult" & vbTab & "lee" & vbTab & "contact" & vbTab & "CRMID=" & Contact.Id.ToString, Line)
            Assert.Contains("FriendlyName=Ann Lee", Line)
            ' One field each for the name, text, type and the one match.
            Assert.Equal(4, Line.Split(vbTab).Length)
            Run.Send("SearchContactClicked", "contact", "Nobody")
            Assert.Equal("NotifyPluginError" & vbTab & Name & vbTab & "QueryFailed" & vbTab, Run.WaitFor("NotifyPluginError"))
        End Using
    End Sub

    <Fact>
    Public Sub ChatIsANoteOnTheRecord()
        Dim Crm As New CrmDouble
        Dim Contact = Crm.Add("contact", "firstname", "Ann", "lastname", "Lee")
        Using Run = Start()
            UseCrm(Run, Crm)
            Run.Send("ChatChange", "CRMID=" & Contact.Id.ToString & ";CRMType=contact", Chat)
            Dim Line As String = Run.WaitFor("ContactFromPlugin")
            Dim Note As Entity = Crm.Records.Single(Function(E) E.LogicalName = "annotation")
            Assert.Equal(Contact.Id, CType(Note("objectid"), EntityReference).Id)
            Assert.Equal("Chat with Op on example.com", Note("subject"))
            Assert.Contains("CRMType=annotation", Line)
            ' The reply also names the linked contact as OldCRMID, with OldCRMType chatsession.
            Assert.Contains("OldCRMID=" & Contact.Id.ToString & ";OldCRMType=chatsession", Line)
        End Using
    End Sub

    <Fact>
    Public Sub ChatWithCaseSavingOpensACaseWithTheNoteOnIt()
        Dim Crm As New CrmDouble
        Dim Contact = Crm.Add("contact", "firstname", "Ann", "lastname", "Lee")
        Using Run = Start()
            ' Only ChatCreatesIncident is set, so a chat with a contact is to open a case.
            UseCrm(Run, Crm, "<AppSettings><ChatCreatesIncident>true</ChatCreatesIncident></AppSettings>")
            Run.Send("ChatChange", "CRMID=" & Contact.Id.ToString & ";CRMType=contact", Chat)
            ' Waits up to 30 seconds for the note; the case is then expected to be there too.
            SpinWaitFor(Function() Crm.Records.Any(Function(E) E.LogicalName = "annotation"))
            Dim CaseRecord As Entity = Crm.Records.Single(Function(E) E.LogicalName = "incident")
            Assert.Equal(Contact.Id, CType(CaseRecord("customerid"), EntityReference).Id)
            Dim Note As Entity = Crm.Records.Single(Function(E) E.LogicalName = "annotation")
            ' The note hangs on the case, not on the contact.
            Assert.Equal(CaseRecord.Id, CType(Note("objectid"), EntityReference).Id)

            ' A chat with a lead makes no case: the note goes on the lead and the client hears of it.
            Dim Lead = Crm.Add("lead", "lastname", "Lee")
            Run.Send("ChatChange", "CRMID=" & Lead.Id.ToString & ";CRMType=lead", Chat)
            Assert.Contains("CRMType=annotation", Run.WaitFor("ContactFromPlugin"))
            ' Still one incident, since the lead's chat made none.
            Assert.Single(Crm.Records, Function(E) E.LogicalName = "incident")
        End Using
    End Sub

    <Fact>
    Public Sub AnswerForAContactWithACallbackPendingStaysWithThePlugin()
        Dim Crm As New CrmDouble
        Dim Contact = Crm.Add("contact", "firstname", "Ann", "lastname", "Lee")
        Using Run = Start()
            UseCrm(Run, Crm)
            Dim Linked As String = "CRMID=" & Contact.Id.ToString & ";CRMType=contact;Email=ann@example.com"
            ' Two callbacks for the same contact, then the client's own record for it.
            Run.Send("CallbackChange", Linked, "")
            Run.Send("CallbackChange", Linked, "")
            Run.Send("ContactFromWhosOn", Linked)
            ' The test takes the search result as the point by which the three events before it
            ' have been handled.
            Run.Send("SearchContactClicked", "contact", "Lee")
            Assert.NotNull(Run.WaitFor("PluginSearchResult"))
            ' None of those three is expected to yield a ContactFromPlugin line or an exception
            ' line.
            Assert.DoesNotContain(Run.Lines, Function(L) L.StartsWith("ContactFromPlugin"))
            Assert.DoesNotContain(Run.Lines, Function(L) L.StartsWith("! "))
        End Using
    End Sub

    <Fact>
    Public Sub OpenRecordStartsTheBrowserOnTheRecordsPage()
        Using Run = Start()
            Run.Send("UpdatePluginSettings", Name, "ann", "secret", "http://127.0.0.1:" & PluginRun.ClosedPort(), "Org|CORP|")
            Run.Send("RequestOpenRecord", "CRMID=" & Guid.NewGuid.ToString & ";CRMType=contact")
            ' Mono here has no browser to hand the address to.
            Assert.StartsWith("! RequestOpenRecord" & vbTab & "System.ComponentModel.Win32Exception", Run.WaitFor("! "))
        End Using
    End Sub

    <Fact>
    Public Sub ConfigurationIsShownAndSavedToTheUsersFile()
        Using Run = Start()
            Run.Send("ShowConfiguration", Name)
            Dim Form = Run.Form(Of frmCRM2011)
            Dim Shown As Boolean
            ' Visible and Opacity are read on the form's own thread.
            OnForm(Form, Sub() Shown = Form.Visible AndAlso Form.Opacity > 0)
            Assert.True(Shown)
            OnForm(Form, Sub()
                             ' These two boxes are expected to be saved as ContactAreaOff and
                             ' ChatCreatesIncident.
                             Ctl(Of CheckBox)(Form, "chkNoContact").Checked = True
                             Ctl(Of RadioButton)(Form, "radCase").Checked = True
                             Ctl(Of Button)(Form, "btnSave").PerformClick()
                         End Sub)
            Assert.NotNull(Run.WaitFor("PluginConfigurationChange" & vbTab & Name & vbTab & "@CRMNOCONTACTS"))
            ' The file is looked for anywhere under this run's AppData, which PluginRun set as
            ' XDG_DATA_HOME; Single demands exactly one.
            Dim Saved As String = File.ReadAllText(Directory.GetFiles(Run.AppData, "WOSCRMCRM.config", SearchOption.AllDirectories).Single)
            Assert.Contains("<ContactAreaOff>true</ContactAreaOff>", Saved)
            Assert.Contains("<ChatCreatesIncident>true</ChatCreatesIncident>", Saved)
            ' After Save the form is expected to be hidden again.
            OnForm(Form, Sub() Shown = Form.Visible)
            Assert.False(Shown)
        End Using
    End Sub

    <Fact>
    Public Sub SearchOptionsGiveTheColumnsOfASearch()
        Dim Crm As New CrmDouble
        Crm.Add("contact", "firstname", "Ann", "lastname", "Lee", "emailaddress1", "ann@example.com")
        Using Run = Start()
            UseCrm(Run, Crm)
            Run.Send("ShowConfiguration", Name)
            Dim Form = Run.Form(Of frmCRM2011)
            ' btnSearch is expected to open frmSearchOptions, which Run.Form finds next.
            OnForm(Form, Sub() Ctl(Of Button)(Form, "btnSearch").PerformClick())
            Dim Options = Run.Form(Of frmSearchOptions)
            OnForm(Options, Sub()
                                ' The type is added, selected, given its fields and headings,
                                ' stored, and the dialog closed with OK.
                                Ctl(Of TextBox)(Options, "txtNew").Text = "contact"
                                Ctl(Of Button)(Options, "btnAdd").PerformClick()
                                Ctl(Of ListBox)(Options, "ListOptions").SelectedItem = "contact"
                                Ctl(Of TextBox)(Options, "txtFields").Text = "lastname,emailaddress1"
                                Ctl(Of TextBox)(Options, "txtHeadings").Text = "Name,Email"
                                Ctl(Of Button)(Options, "btnStoreFields").PerformClick()
                                Ctl(Of Button)(Options, "btnOK").PerformClick()
                            End Sub)
            Assert.NotNull(Run.WaitFor("PluginConfigurationChange" & vbTab & Name & vbTab & "@SEARCHLISTTYPES:contact"))
            Run.Send("SearchContactClicked", "contact", "Lee")
            ' FormData holds the configured fields' values in order, joined by commas: lastname,
            ' then emailaddress1.
            Assert.Contains("FormData=Lee,ann@example.com", Run.WaitFor("PluginSearchResult"))
            ' The headings go out as the search columns.
            Assert.Contains(Run.Lines, Function(L) L = "PluginConfigurationChange" & vbTab & Name & vbTab & "@SEARCHLISTCOLUMNS:Name,Email")
        End Using
    End Sub

    <Fact>
    Public Sub DisconnectedLeavesTheClientsEventsUnanswered()
        Using Run = Start()
            ' After Disconnected, the settings below get no answer, not even the network error the
            ' closed port would otherwise give.
            Run.Send("Disconnected")
            Run.Send("UpdatePluginSettings", Name, "ann", "secret", "http://127.0.0.1:" & PluginRun.ClosedPort(), "Org|CORP|")
            Threading.Thread.Sleep(2000)
            ' Two seconds on, the ready line is still the only line.
            Assert.Equal({"NotifyPluginReady" & vbTab & Name}, Run.Lines)
        End Using
    End Sub

    ''' <summary>
    ''' Polls for up to 30 seconds and returns False on timeout instead of failing.
    ''' </summary>
    Private Shared Function SpinWaitFor(ByVal Condition As Func(Of Boolean)) As Boolean
        Return Threading.SpinWait.SpinUntil(Condition, 30000)
    End Function
End Class
