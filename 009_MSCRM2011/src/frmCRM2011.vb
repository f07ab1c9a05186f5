' Links a client plug-in host, reached through a running WOClientPlugin factory, to the MSD2011
' CRM component, and also serves as the settings window for that link. On load it attaches to the
' factory, gets the plug-in, fills the controls from MSD.Settings and reports ready. Host events
' such as contact lookups, chat and callback changes, searches and settings go to MSD. MSD's
' events (contacts, search results, login, errors, settings) go back to the plug-in. CallContacts
' keeps type|id keys for callback sessions, so a contact MSD returns under a pending key is
' consumed and not pushed to the host.
Imports WOClientPlugin

Partial Public Class frmCRM2011
    ''' <summary>
    ''' Set to Nothing on disconnect, which is why the handlers that call the host check it first.
    ''' </summary>
    Dim WithEvents WOP As clsWOPlugin
    Dim WithEvents MSD As MSD2011
    Dim WOFactory As clsPluginFactory
    Dim MyName As String
    ''' <summary>
    ''' Built by UpdatePluginSettings as a record-page template with {type} and {crmid}
    ''' placeholders, then filled in by WOP_RequestOpenRecord.
    ''' </summary>
    Public MainURL As String
    Public WebAccessURL As String = ""
    ''' <summary>
    ''' Keyed the same type|id way as CallContacts and checked before it in MSD_ContactReturn.
    ''' </summary>
    Dim ChatContacts As Hashtable
    Dim CallContacts As Hashtable

#Region "Initialisation"
    ''' <summary>
    ''' Used by ShowForm to marshal itself onto the form's thread.
    ''' </summary>
    Private Delegate Sub ShowFormDelegate()

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        AddHandler Load, AddressOf frmCRM2011_Load
    End Sub

    Private Sub frmCRM2011_Load(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Mono raises Load again each time the window is re-created (Save and Cancel change
        ' ShowInTaskbar); the plug-in attaches once.
        If MSD IsNot Nothing Then Exit Sub
        ' Zero opacity keeps the form unseen until Timer1 hides it after it is shown.
        Me.Opacity = 0
        MyName = "Dynamics 2011"
        MSD = New MSD2011
        MSD.Parent = Me
        ChatContacts = New Hashtable
        CallContacts = New Hashtable
        Try
            ' GetObject with no path attaches to an already running instance registered under this
            ' ProgID and throws if none is running, which the Catch turns into Nothing.
            WOFactory = GetObject(, "WOClientPlugin.clsPluginFactory")
        Catch ex As Exception
            WOFactory = Nothing
        End Try
        ' Without a host the form closes before WOP is set or the timer starts.
        If WOFactory Is Nothing Then
            Me.Close()
            Exit Sub
        End If
        ' MSD and the form are ready before NotifyPluginReady, so host events raised after it find
        ' their handlers' state in place.
        WOP = WOFactory.GetWOPlugin()
        FillForm()
        Me.Timer1.Enabled = True
        WOP.NotifyPluginReady(MyName)
    End Sub

#End Region

    ''' <summary>
    ''' Copies stored settings into the controls and is used again by Cancel to throw away edits.
    ''' The incident flag wins over the activity flag, and the activity name is only shown when
    ''' activity mode is selected.
    ''' </summary>
    Private Sub FillForm()
        Me.chkNoContact.Checked = MSD.Settings.ContactAreaOff
        If MSD.Settings.ChatCreatesIncident Then
            Me.radCase.Select()
        ElseIf MSD.Settings.ChatCreatesActivity Then
            Me.txtActivityName.Text = MSD.Settings.ChatActivityName
            Me.radActivity.Select()
        Else
            Me.radAnnotation.Select()
        End If
        txtOrgUrl.Text = MSD.Settings.UrlOrganizationName
    End Sub

    ''' <summary>
    ''' ToLower makes "Case" in any letter case skip tracking.
    ''' </summary>
    Private Sub WOP_CallbackChange(ByRef VisitorContact As WOClientPlugin.tpVisitorContact, ByRef CallbackSession As WOClientPlugin.tpCallback) Handles WOP.CallbackChange
        If VisitorContact.CRMType.ToLower = "case" Then Exit Sub
        ' The key has the same type|id form built in MSD_ContactReturn; a key that is already
        ' pending takes the newer session.
        CallContacts(VisitorContact.CRMType & "|" & VisitorContact.CRMID) = CallbackSession
    End Sub

    Public Function GetSettings() As AppSettings
        Return MSD.Settings
    End Function

    Public Sub SetSettings(Settings As AppSettings)
        MSD.Settings = Settings
    End Sub

    Private Sub WOP_ChatChange(ByRef VisitorContact As tpVisitorContact, ByRef ChatSession As tpChatSession) Handles WOP.ChatChange
        ' Only the exact lowercase "case" is renamed to "incident" before MSD gets the type.
        If VisitorContact.CRMType = "case" Then VisitorContact.CRMType = "incident"
        MSD.UpdateChatAsync(ChatSession, VisitorContact.CRMType, VisitorContact.CRMID)
    End Sub

    Private Sub WOP_ContactFromWhosOn(ByRef VisitorContact As tpVisitorContact) Handles WOP.ContactFromWhosOn
        ' The lookup is dropped without notice if MSD is not Ready or the contact area is turned
        ' off.
        If MSD.Ready And MSD.Settings.ContactAreaOff = False Then MSD.GetContactAsync(VisitorContact)
    End Sub

    ''' <summary>
    ''' WOP is cleared first so handlers that run after this skip host calls; then MSD shuts down
    ''' and the application exits.
    ''' </summary>
    Private Sub WOP_Disconnected() Handles WOP.Disconnected
        WOP = Nothing
        If MSD IsNot Nothing Then MSD.Shutdown()
        Application.Exit()
    End Sub

    Private Sub WOP_RequestOpenRecord(ByRef VisitorContact As tpVisitorContact) Handles WOP.RequestOpenRecord

        ' A Nothing or empty CRMID opens nothing. The type is matched without regard to case, and
        ' unknown types get "0" as the {type} value.
        If IsNothing(VisitorContact.CRMID) = False Then
            If VisitorContact.CRMID.Length > 0 Then
                Dim Location As String
                Select Case VisitorContact.CRMType.ToLower
                    Case "lead"
                        Location = "4"
                    Case "account"
                        Location = "1"
                    Case "contact"
                        Location = "2"
                    Case "case", "incident"
                        Location = "112"
                    Case Else
                        Location = "0"
                End Select
                Process.Start(MainURL.Replace("{type}", Location).Replace("{crmid}", VisitorContact.CRMID))
            End If

        End If
    End Sub

    Private Sub WOP_SearchContactClicked(ByRef ContactType As String, ByRef SearchFor As String) Handles WOP.SearchContactClicked
        If MSD.Ready Then
            If MSD.Settings.GetSearchMappings.ContainsKey(ContactType) Then
                Dim SavedMap As SearchMapping = MSD.Settings.GetSearchMappings.Item(ContactType)
                WOP.PluginConfigurationChange(MyName, "@SEARCHLISTCOLUMNS:" & Join(SavedMap.ColumnHeaders.ToArray, ","))
            End If
            MSD.SearchAsync(ContactType, SearchFor)
        End If

    End Sub

    Private Sub WOP_UpdateContactClicked(ByRef VisitorContact As tpVisitorContact) Handles WOP.UpdateContactClicked
        If MSD.Ready And MSD.Settings.ContactAreaOff = False Then MSD.UpdateContactAsync(VisitorContact)
    End Sub

    Private Sub WOP_UpdatePluginSettings(ByRef PluginName As String, ByRef User As String, ByRef Password As String, ByRef URL As String, ByRef Data As String) Handles WOP.UpdatePluginSettings
        Dim OrgName As String = ""
        ' Uses the organization name stored before this call; settings loaded from Data below only
        ' affect later calls.
        If Len(MSD.Settings.UrlOrganizationName) > 0 Then OrgName = "/" & MSD.Settings.UrlOrganizationName

        If PluginName = MyName Then

            Try
                ' Data needs at least three '|' fields; with fewer, indexing throws after MainURL
                ' is set, the remaining steps are skipped and the error goes to the client.
                Dim SettingsForCRM As String() = Data.Split("|")
                ' OrgName is either empty or starts with "/", so this trims only when no
                ' organization is set, and Login then gets the URL without its trailing slash.
                ' With an organization "org" and a URL ending in "/", URL keeps its slash and
                ' MainURL becomes the trimmed URL plus "/org/".
                If URL.EndsWith("/") And Not OrgName.StartsWith("/") Then
                    URL = URL.TrimEnd("/"c)
                End If

                If OrgName.Length > 0 Then
                    MainURL = URL.TrimEnd("/"c) & OrgName
                Else
                    MainURL = URL
                End If
                If MainURL.EndsWith("/") = False Then MainURL = MainURL & "/"
                MainURL = MainURL & "main.aspx?etc={type}&id={{crmid}}&pagetype=entityrecord"
                ' The first two Data fields go to Login as they are.
                MSD.Login(User, Password, URL, SettingsForCRM(0), SettingsForCRM(1))
                ' A non-empty third field is logged and loaded into the settings after Login is
                ' called.
                If SettingsForCRM(2).Length > 0 Then
                    MSD.TraceLog("frm.UpdatePluginSettings", "Settings Data: " & SettingsForCRM(2))
                    MSD.Settings.LoadAppSettings(SettingsForCRM(2))
                End If
                ' Search types are sent as a comma-joined list; an empty list sends the prefix
                ' alone.
                If MSD.Settings.SearchTypeList.Count > 0 Then
                    If WOP IsNot Nothing Then WOP.PluginConfigurationChange(MyName, "@SEARCHLISTTYPES:" & Join(MSD.Settings.SearchTypeList.ToArray, ","))
                Else
                    If WOP IsNot Nothing Then WOP.PluginConfigurationChange(MyName, "@SEARCHLISTTYPES:")
                End If
                If MSD.Settings.ContactAreaOff Then
                    If WOP IsNot Nothing Then WOP.PluginConfigurationChange(MyName, "@CRMNOCONTACTS")
                End If
                If MSD.Settings.ChatCreatesIncident Or MSD.Settings.ChatCreatesActivity Then
                    If WOP IsNot Nothing Then WOP.PluginConfigurationChange(MyName, "@CRMCHATSAVE")
                End If


            Catch ex As Exception
                ' Every failure here is reported as a network error that carries the exception
                ' message.
                If WOP IsNot Nothing Then WOP.NotifyPluginError(MyName, PluginError.NetworkError, ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Lets other forms pass a configuration string to the host; any failure is swallowed.
    ''' </summary>
    Public Sub SettingsChange(Setting As String)
        Try
            MSD.TraceLog("frm.SettingsChange", "Data: " & Setting)
            If WOP IsNot Nothing Then WOP.PluginConfigurationChange(MyName, Setting)
        Catch ex As Exception

        End Try
    End Sub


    Private Sub MSD_SettingsChange(Setting As String) Handles MSD.SettingsChange
        Try
            If WOP IsNot Nothing Then WOP.PluginConfigurationChange(MyName, Setting)
        Catch ex As Exception

        End Try

    End Sub



    ''' <summary>
    ''' Each match removes its key, so each pending entry absorbs one returned contact; contacts
    ''' with no pending key are passed to the host.
    ''' </summary>
    Private Sub MSD_ContactReturn(NewContact As tpVisitorContact) Handles MSD.ContactReturn
        Dim Key As String = NewContact.CRMType & "|" & NewContact.CRMID
        If ChatContacts.ContainsKey(Key) Then
            ChatContacts.Remove(Key)
        ElseIf CallContacts.ContainsKey(Key) Then
            CallContacts.Remove(Key)
        Else

            If WOP IsNot Nothing Then WOP.ContactFromPlugin(NewContact)
        End If
    End Sub

    ''' <summary>
    ''' ShowForm is reached only when the event is raised off the form's thread.
    ''' </summary>
    Private Sub WOPlugin_ShowConfiguration(ByRef PluginName As String) Handles WOP.ShowConfiguration
        If PluginName = MyName Then
            If Me.InvokeRequired Then
                ShowForm()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Calls itself through Invoke when needed, then makes the window visible and shows it in the
    ''' taskbar again.
    ''' </summary>
    Private Sub ShowForm()
        If Me.InvokeRequired Then
            Me.Invoke(New ShowFormDelegate(AddressOf ShowForm))
        Else
            Me.ShowInTaskbar = True
            Me.WindowState = FormWindowState.Normal
            Me.Opacity = 100
            Me.Show()
            Me.BringToFront()
        End If
    End Sub

    Private Sub MSD_ContactsReturn(SearchedText As String, ContactType As String, NewContacts() As tpVisitorContact) Handles MSD.ContactsReturn
        If WOP IsNot Nothing Then WOP.PluginSearchResult(SearchedText, ContactType, NewContacts)
    End Sub

    Private Sub MSD_LoggedIn() Handles MSD.LoggedIn
        If WOP IsNot Nothing Then WOP.NotifyPluginLoggedIn(MyName)
    End Sub

    Private Sub MSD_NewError(ErrCode As PluginError, ErrText As String) Handles MSD.NewError
        If WOP IsNot Nothing Then WOP.NotifyPluginError(MyName, ErrCode, ErrText)
    End Sub

    ''' <summary>
    ''' Hides the form once after it has first been shown, then stops so it does not fire again.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Me.Hide()
        Timer1.Stop()
    End Sub

    Private Sub TextBox1_TextChanged(sender As Object, e As EventArgs)

    End Sub
    Private Sub CheckEntity()

    End Sub

    ''' <summary>
    ''' An activity name that MSD does not report as "OK" shows the error, opens a help page and
    ''' leaves the settings unchanged.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        If radActivity.Checked Then
            Dim NewName As String = txtActivityName.Text
            Dim ActivityNameCheck As String = MSD.VerifyActivityEntity(NewName)
            If ActivityNameCheck <> "OK" Then
                MessageBox.Show("Unable to verify activity.  Please ensure that the Dynamics activity type is installed.  Error: " & ActivityNameCheck)
                Process.Start("https://www.vendor.example/forum/forum_posts.asp?TID=8711")
                Exit Sub
            End If
            txtActivityName.Text = NewName
        End If
        ' Warns only when the contact area goes from off to on, because the host is told nothing
        ' in that case.
        If MSD.Settings.ContactAreaOff And chkNoContact.Checked = False Then MessageBox.Show("You must close and reopen the client in order for the contact area button to show correctly.")
        MSD.Settings.ContactAreaOff = chkNoContact.Checked
        MSD.Settings.ChatCreatesIncident = radCase.Checked
        MSD.Settings.ChatCreatesActivity = radActivity.Checked
        MSD.Settings.ChatActivityName = txtActivityName.Text
        MSD.Settings.UrlOrganizationName = txtOrgUrl.Text
        ' Re-applies the mode so that only the selected mode's flag stays set, and the activity
        ' name is cleared unless activity mode is chosen.
        If radActivity.Checked Then
            MSD.Settings.ChatCreatesIncident = False
            MSD.Settings.ChatActivityName = txtActivityName.Text
            MSD.Settings.ChatCreatesActivity = True
        ElseIf radCase.Checked Then
            MSD.Settings.ChatCreatesIncident = True
            MSD.Settings.ChatActivityName = ""
            MSD.Settings.ChatCreatesActivity = False
        Else
            MSD.Settings.ChatActivityName = ""
            MSD.Settings.ChatCreatesActivity = False
            MSD.Settings.ChatCreatesIncident = False
        End If

        If MSD.Settings.ContactAreaOff Then
            WOP.PluginConfigurationChange(MyName, "@CRMNOCONTACTS")
        End If
        ' Hides the form the same way Cancel does, then persists the settings.
        Me.Visible = False
        Me.ShowInTaskbar = False
        Me.Opacity = 0
        MSD.Settings.SaveAppSettings()

    End Sub

    Private Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        frmSearchOptions.Show()
    End Sub

    Private Sub chkNoContact_CheckedChanged(sender As Object, e As EventArgs) Handles chkNoContact.CheckedChanged

    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click

    End Sub

    Private Sub chkCreateTicket_CheckedChanged(sender As Object, e As EventArgs)

    End Sub

    Private Sub radAnnotation_CheckedChanged(sender As Object, e As EventArgs) Handles radAnnotation.CheckedChanged

    End Sub

    Private Sub txtActivityName_TextChanged(sender As Object, e As EventArgs) Handles txtActivityName.TextChanged

    End Sub

    ''' <summary>
    ''' Hides the form and refills the controls from the unchanged settings, which discards edits.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Visible = False
        Me.ShowInTaskbar = False
        Me.Opacity = 0
        FillForm()
    End Sub

    Private Sub groupChat_Enter(sender As Object, e As EventArgs) Handles groupChat.Enter

    End Sub
End Class
