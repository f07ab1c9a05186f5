Imports System.Reflection
Imports Microsoft.Xrm.Sdk

''' <summary>
''' frmCRM4 and its MSDynamicsCRM under the stand-in host, on Xvfb. No CRM server can be had here,
''' so the log-in fails; for the jobs behind it, a CRM double in memory is put where the log-in
''' leaves its proxy, and answers the requests the jobs queue.
''' </summary>
Public Class frmCRM4Tests
    Const Name As String = "Dynamics 4"
    ''' <summary>
    ''' A visitor record linked to no CRM record yet, since CRMID and CRMType are empty. The tests
    ''' expect its email to find the account and its FriendlyName's two words to become a new lead's
    ''' first and last name.
    ''' </summary>
    Const Visitor As String = "CRMID=;CRMType=;Company=;Email=ann@example.com;FriendlyName=Ann Lee;Domain=example.com"

    ''' <summary>
    ''' Each test gets its own PluginRun on the assembly that holds frmCRM4. Its Using block
    ''' disposes the run, which sends Disconnected and puts Console.Out back.
    ''' </summary>
    Private Shared Function Start() As PluginRun
        Return New PluginRun(GetType(frmCRM4).Assembly)
    End Function

    ''' <summary>
    ''' Puts the double where DoLogin leaves its proxy and marks the plug-in logged in, then sends the
    ''' settings, whose Login starts the worker that runs the queue.
    ''' </summary>
    Private Shared Sub UseCrm(ByVal Run As PluginRun, ByVal Crm As CrmDouble)
        ' Type.GetField gives Nothing for a name the plug-in lacks, so a renamed _MSD or CRM field
        ' shows here as a NullReferenceException, not as a failed assertion.
        Dim MSD As MSDynamicsCRM = PluginRun.Field(Run.Plugin, "_MSD").GetValue(Run.Plugin)
        ' The proxy has to be in place before the settings below go out, because the worker their
        ' Login starts is what sends the queued requests.
        PluginRun.Field(MSD, "CRM").SetValue(MSD, Crm)
        MSD.Ready = True
        ' The URL's port comes from ClosedPort, so any real connection attempt meets no server;
        ' the last field packs the organization and the domain as "Org|CORP".
        Run.Send("UpdatePluginSettings", Name, "ann", "secret", "http://127.0.0.1:" & PluginRun.ClosedPort(), "Org|CORP")
    End Sub

    <Fact>
    Public Sub AttachSaysReady()
        Using Run = Start()
            ' Mono raises Load a second time when Load changes ShowInTaskbar, so Ready may come twice.
            Assert.NotEmpty(Run.Lines)
            Assert.All(Run.Lines, Sub(L) Assert.Equal("NotifyPluginReady" & vbTab & Name, L))
        End Using
    End Sub

    <Fact>
    Public Sub UnreachableServerIsANetworkError()
        Dim Port As Integer = PluginRun.ClosedPort()
        Using Run = Start()
            Run.Send("UpdatePluginSettings", Name, "ann", "secret", "http://127.0.0.1:" & Port, "Org|CORP")
            ' WaitFor gives the first printed line with this prefix, or Nothing after 30 seconds,
            ' which makes the Contains below fail.
            Dim Err As String = Run.WaitFor("NotifyPluginError" & vbTab & Name & vbTab & "NetworkError" & vbTab)
            ' The expected address is the settings URL followed by the organization's service
            ' path, /Org/XRMServices/2011/Organization.svc.
            Assert.Contains("http://127.0.0.1:" & Port & "/Org/XRMServices/2011/Organization.svc", Err)
        End Using
    End Sub

    <Fact>
    Public Sub SettingsForAnotherPluginAreLeftAlone()
        Using Run = Start()
            Dim Before As Integer = Run.Lines.Length
            Run.Send("UpdatePluginSettings", "Other", "ann", "secret", "http://127.0.0.1:" & PluginRun.ClosedPort(), "Org|CORP")
            ' A fixed one-second wait, so a reply that came later than that would go unseen.
            Threading.Thread.Sleep(1000)
            Assert.Equal(Before, Run.Lines.Length)
        End Using
    End Sub

    <Fact>
    Public Sub VisitorIsFoundAmongTheAccountsByEmail()
        Dim Crm As New CrmDouble
        Dim Account = Crm.Add("account", "name", "Example Ltd", "emailaddress1", "ann@example.com", "telephone1", "555 0100")
        Using Run = Start()
            UseCrm(Run, Crm)
            ' With CRMID empty there is no record to fetch, so the reply can name the account only
            ' by finding it through a query on the stored records.
            Run.Send("ContactFromWhosOn", Visitor)
            Dim Line As String = Run.WaitFor("ContactFromPlugin")
            Assert.Contains("CRMID=" & Account.Id.ToString & ";CRMType=account", Line)
            Assert.Contains("FriendlyName=Example Ltd", Line)
            Assert.Contains("Phone=555 0100", Line)
        End Using
    End Sub

    <Fact>
    Public Sub LinkedCaseIsFetched()
        Dim Crm As New CrmDouble
        Dim CaseRecord = Crm.Add("incident", "title", "Printer on fire")
        Using Run = Start()
            UseCrm(Run, Crm)
            ' The host calls it a case while CrmDouble holds it as incident, so its title can come
            ' back only if the plug-in fetches an incident; a fetch under the name case meets the
            ' does-not-exist fault.
            Run.Send("ContactFromWhosOn", "CRMID=" & CaseRecord.Id.ToString & ";CRMType=case")
            Assert.Contains("CRMType=case;", Run.WaitFor("ContactFromPlugin"))
            ' WaitFor returns the first matching line both times, so both assertions read the same
            ' reply.
            Assert.Contains("FriendlyName=Printer on fire", Run.WaitFor("ContactFromPlugin"))
        End Using
    End Sub

    <Fact>
    Public Sub NewVisitorIsCreatedAsALead()
        Dim Crm As New CrmDouble
        Using Run = Start()
            UseCrm(Run, Crm)
            Run.Send("UpdateContactClicked", Visitor)
            Dim Line As String = Run.WaitFor("ContactFromPlugin")
            Dim Lead As Entity = Crm.Records.Single
            ' Compared in order: the entity name, FriendlyName split into first and last name, a
            ' subject built from Domain, and the email.
            Assert.Equal({"lead", "Ann", "Lee", "Visitor on website example.com", "ann@example.com"},
                         {Lead.LogicalName, Lead("firstname"), Lead("lastname"), Lead("subject"), Lead("emailaddress1")})
            Assert.Contains("CRMID=" & Lead.Id.ToString & ";CRMType=lead", Line)
        End Using
    End Sub

    <Fact>
    Public Sub SearchReturnsTheMatchesOrQueryFailed()
        Dim Crm As New CrmDouble
        Dim Contact = Crm.Add("contact", "firstname", "Ann", "lastname", "Lee", "emailaddress1", "ann@example.com")
        Using Run = Start()
            UseCrm(Run, Crm)
            ' The search text is lower-case while the stored last name is capitalised; CrmDouble
            ' ignores case for Equal and Like alike, so the contact matches either way.
            Run.Send("SearchContactClicked", "contact", "lee")
            Dim Line As String = Run.WaitFor("PluginSearchResult")
            Assert.StartsWith("PluginSearchResult" & vbTab & "lee" & vbTab & "contact" & vbTab & "CRMID=" & Contact.Id.ToString, Line)
            Assert.Contains("FriendlyName=Ann Lee", Line)
            Run.Send("SearchContactClicked", "contact", "Nobody")
            ' No match is expected as a QueryFailed error with an empty detail, so the line ends
            ' in the tab; it must also be the run's first NotifyPluginError.
            Assert.Equal("NotifyPluginError" & vbTab & Name & vbTab & "QueryFailed" & vbTab, Run.WaitFor("NotifyPluginError"))
        End Using
    End Sub

    <Fact>
    Public Sub ChatIsANoteOnTheRecord()
        Dim Crm As New CrmDouble
        Dim Contact = Crm.Add("contact", "firstname", "Ann", "lastname", "Lee")
        Using Run = Start()
            UseCrm(Run, Crm)
            Run.Send("ChatChange", "CRMID=" & Contact.Id.ToString & ";CRMType=contact", "ChatUID=c1;OperatorName=Op;VisitorName=Ann;Text=hello;Domain=example.com;IP=127.0.0.1")
            Dim Line As String = Run.WaitFor("ContactFromPlugin")
            Dim Note As Entity = Crm.Records.Single(Function(E) E.LogicalName = "annotation")
            Assert.Equal(Contact.Id, CType(Note("objectid"), EntityReference).Id)
            ' The note text is "Visitor chatted from", the IP, "as", the visitor name, a blank
            ' line, then the chat text.
            Assert.Equal("Visitor chatted from 127.0.0.1 as Ann" & vbCrLf & vbCrLf & "hello", Note("notetext"))
            Assert.Contains("CRMType=annotation", Line)
        End Using
    End Sub

    <Fact>
    Public Sub CallbackOnACaseIsLoggedAtOnceAndOnAContactAfterItsUpdate()
        Dim Crm As New CrmDouble
        Dim CaseRecord = Crm.Add("incident", "title", "Printer on fire")
        Dim Contact = Crm.Add("contact", "firstname", "Ann", "lastname", "Lee")
        Using Run = Start()
            UseCrm(Run, Crm)
            Run.Send("CallbackChange", "CRMID=" & CaseRecord.Id.ToString & ";CRMType=case", "")
            Run.Send("CallbackChange", "CRMID=" & Contact.Id.ToString & ";CRMType=contact;Email=ann@example.org;FriendlyName=Ann Lee", "")
            ' The callbacks are handled on the plug-in's worker, so the test polls a fresh copy of
            ' the records for up to 30 seconds until both phone calls exist.
            Assert.True(Threading.SpinWait.SpinUntil(Function() Crm.Records.Where(Function(E) E.LogicalName = "phonecall").Count = 2, 30000))
            Dim Regarding = Crm.Records.Where(Function(E) E.LogicalName = "phonecall").Select(Function(E) CType(E("regardingobjectid"), EntityReference))
            Assert.Equal({"incident", "contact"}, Regarding.Select(Function(R) R.LogicalName))
            ' Records copies the list but not the entities, and updates write into the stored
            ' entity, so the object Add returned carries the email the callback sent.
            Assert.Equal("ann@example.org", Contact("emailaddress1"))
        End Using
    End Sub

    <Fact>
    Public Sub OpenRecordStartsTheBrowserOnTheRecordsPage()
        Using Run = Start()
            Run.Send("UpdatePluginSettings", Name, "ann", "secret", "http://127.0.0.1:" & PluginRun.ClosedPort(), "Org|CORP")
            Run.Send("RequestOpenRecord", "CRMID=" & Guid.NewGuid.ToString & ";CRMType=contact")
            ' Mono here has no browser to hand the address to.
            Assert.StartsWith("! RequestOpenRecord" & vbTab & "System.ComponentModel.Win32Exception", Run.WaitFor("! "))
        End Using
    End Sub

    <Fact>
    Public Sub ConfigurationSaysTheTestSucceeded()
        Using Run = Start()
            ' The message box is modal on the thread that raises the event.
            Dim Raised = Threading.Tasks.Task.Run(Sub() Run.Send("ShowConfiguration", Name))
            Dim Text As FieldInfo = Nothing
            Dim Box As Form = Nothing
            Assert.True(Threading.SpinWait.SpinUntil(Function()
                                                         Try
                                                             ' The message box is told apart by its private
                                                             ' msgbox_text field; LastOrDefault takes the newest
                                                             ' such form.
                                                             Box = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(F) F.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance) IsNot Nothing)
                                                         Catch ex As InvalidOperationException
                                                             ' The plug-in's thread changed the list while it was read.
                                                         End Try
                                                         Return Box IsNot Nothing
                                                     End Function, 30000))
            Dim Said As String = Box.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Box)
            ' Close runs on the box's own thread through Invoke; that ends the modal call and lets
            ' the raising task finish within the wait below.
            Box.Invoke(New MethodInvoker(AddressOf Box.Close))
            Assert.True(Raised.Wait(10000))
            Assert.Equal("Test Successful.  Advanced Configuration not yet implemented.", Said)
        End Using
    End Sub
End Class
