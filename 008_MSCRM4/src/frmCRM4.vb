' Connects a host plugin object to a CRM connector through a form that stays hidden. On load the
' form attaches to a running plugin factory, gets the plugin and announces itself as ready. It
' then forwards plugin events to asynchronous MSD calls and passes MSD results back to the plugin.
' MSD is logged in only after UpdatePluginSettings delivers this plugin's settings, and most
' handlers do nothing until MSD.Ready is true. Sessions waiting on a contact lookup are kept in
' tables keyed "CRMType|CRMID" until MSD_ContactReturn logs them.
Imports WOClientPlugin


Public Class frmCRM4
	Private WithEvents WOPlugin As WOClientPlugin.clsWOPlugin
	Private WithEvents MSD As MSDynamicsCRM
	Private WOFactory As WOClientPlugin.clsPluginFactory

	Private MyName As String
	''' <summary>
	''' Pending sessions keyed "CRMType|CRMID". MSD_ContactReturn removes each entry once it has
	''' logged it.
	''' </summary>
	Private ChatContacts As System.Collections.Hashtable
	Private CallContacts As System.Collections.Hashtable
	''' <summary>
	''' Record URL template with {type} and {crmid} placeholders. It is built in
	''' UpdatePluginSettings and stays Nothing until then.
	''' </summary>
	Private SFAURL As String

	Private Sub frmCRM4_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Show makes a form visible after Load runs, so the form is also hidden here by zero
        ' opacity and again by Timer1.
        Me.Visible = False
        Me.ShowInTaskbar = False
        Me.Opacity = 0
		Me.Timer1.Enabled = True
		MyName = "Dynamics 4"
		MSD = New MSDynamicsCRM
		Try
			' An empty path makes GetObject attach to an already running instance. If none is
			' running it throws, and the form closes.
			WOFactory = GetObject(, "WOClientPlugin.clsPluginFactory")
		Catch ex As Exception
			WOFactory = Nothing
		End Try
        If WOFactory Is Nothing Then
            Me.Close()
            Exit Sub
        End If
        ' The tables are created before WOPlugin is assigned, because its events can fire only
        ' after that assignment.
        ChatContacts = New System.Collections.Hashtable
        CallContacts = New System.Collections.Hashtable
        WOPlugin = WOFactory.GetWOPlugin()

        WOPlugin.NotifyPluginReady(MyName)
    End Sub

	Private Sub WOPlugin_CallbackChange(ByRef VisitorContact As WOClientPlugin.tpVisitorContact, ByRef CallbackSession As WOClientPlugin.tpCallback) Handles WOPlugin.CallbackChange
		If MSD.Ready Then
			' Callbacks for cases are logged directly. For other types the contact is updated
			' first, and the callback is logged when the contact returns.
			If VisitorContact.CRMType.ToLower = "case" Then
				MSD.UpdateCallbackAsync(CallbackSession, VisitorContact.CRMType, VisitorContact.CRMID)
			Else
				' A callback still pending for the same type|ID is replaced by the newer one. It is stored
				' before the update so MSD_ContactReturn can log it against the returned contact.
				CallContacts.Item(VisitorContact.CRMType & "|" & VisitorContact.CRMID) = CallbackSession
				MSD.UpdateContactAsync(VisitorContact)
			End If
		End If
	End Sub

	Private Sub WOPlugin_ChatChange(ByRef VisitorContact As WOClientPlugin.tpVisitorContact, ByRef ChatSession As WOClientPlugin.tpChatSession) Handles WOPlugin.ChatChange
		If MSD.Ready Then
			MSD.UpdateChatAsync(ChatSession, VisitorContact.CRMType, VisitorContact.CRMID)
		End If
	End Sub

	Private Sub WOPlugin_ContactFromWhosOn(ByRef VisitorContact As WOClientPlugin.tpVisitorContact) Handles WOPlugin.ContactFromWhosOn
		If MSD.Ready Then
			MSD.GetContactAsync(VisitorContact)
		End If
	End Sub

	Private Sub WOPlugin_Disconnected() Handles WOPlugin.Disconnected
		Application.Exit()
	End Sub
	Private Sub WOPlugin_RequestOpenRecord(ByRef VisitorContact As WOClientPlugin.tpVisitorContact) Handles WOPlugin.RequestOpenRecord
		' A record opens only when an ID exists. Each type maps to a URL segment, for example
		' "Account" gives "accts", and any unlisted type gives "ents".
		If VisitorContact.CRMID IsNot Nothing AndAlso VisitorContact.CRMID.Length > 0 Then
			Dim ContactType As String
			Select Case VisitorContact.CRMType.ToLower
				Case "lead" : ContactType = "leads"
				Case "account" : ContactType = "accts"
				Case "contact" : ContactType = "conts"
				Case Else : ContactType = "ents"
			End Select
			' Passing a URL to Process.Start opens it with the system's default handler.
			System.Diagnostics.Process.Start(SFAURL.Replace("{type}", ContactType).Replace("{crmid}", VisitorContact.CRMID))
		End If
	End Sub

	Private Sub WOPlugin_SearchContactClicked(ByRef ContactType As String, ByRef SearchFor As String) Handles WOPlugin.SearchContactClicked
		If MSD.Ready Then
			MSD.SearchAsync(ContactType, SearchFor)
		End If
	End Sub

	Private Sub WOPlugin_ShowConfiguration(ByRef PluginName As String) Handles WOPlugin.ShowConfiguration
		If PluginName = MyName Then
			MsgBox("Test Successful.  Advanced Configuration not yet implemented.")
		End If
	End Sub

	Private Sub WOPlugin_UpdateContactClicked(ByRef VisitorContact As WOClientPlugin.tpVisitorContact) Handles WOPlugin.UpdateContactClicked
		If MSD.Ready Then
			MSD.UpdateContactAsync(VisitorContact)
		End If
	End Sub

	Private Sub WOPlugin_UpdatePluginSettings(ByRef PluginName As String, ByRef User As String, ByRef Password As String, ByRef URL As String, ByRef Data As String) Handles WOPlugin.UpdatePluginSettings
		If PluginName = MyName Then
			' Data is pipe-delimited and must hold at least two fields, or indexing Settings(1)
			' throws. Trailing slashes are trimmed from URL so that exactly one slash joins it to
			' the first field.
			Dim Settings() As String = Data.Split("|")
			SFAURL = URL.TrimEnd("/"c) & "/" & Settings(0) & "/sfa/{type}/edit.aspx?id={{crmid}}"
			MSD.Login(User, Password, URL, Settings(0), Settings(1))
		End If
	End Sub

	Private Sub MSD_ContactReturn(ByVal NewContact As WOClientPlugin.tpVisitorContact) Handles MSD.ContactReturn
		' The key is built the same way as in CallbackChange. A pending chat is checked before a
		' pending callback, and a contact matching neither goes to the plugin.
		Dim ContactFlag As String = NewContact.CRMType & "|" & NewContact.CRMID
		If ChatContacts.ContainsKey(ContactFlag) Then
			MSD.UpdateChatAsync(ChatContacts.Item(ContactFlag), NewContact.CRMType, NewContact.CRMID)
			ChatContacts.Remove(ContactFlag)
		ElseIf CallContacts.ContainsKey(ContactFlag) Then
			MSD.UpdateCallbackAsync(CallContacts.Item(ContactFlag), NewContact.CRMType, NewContact.CRMID)
			CallContacts.Remove(ContactFlag)
		Else
            WOPlugin.ContactFromPlugin(NewContact)
		End If
	End Sub
	Private Sub MSD_ContactsReturn(ByVal SearchedText As String, ByVal ContactType As String, ByVal NewContacts() As WOClientPlugin.tpVisitorContact) Handles MSD.ContactsReturn
        ' Search results pass through unchanged, together with the original text and type.
        WOPlugin.PluginSearchResult(SearchedText, ContactType, NewContacts)
	End Sub

	Private Sub MSD_LoggedIn() Handles MSD.LoggedIn
        WOPlugin.NotifyPluginLoggedIn(MyName)
	End Sub

	Private Sub MSD_NewError(ByVal ErrCode As WOClientPlugin.PluginError, ByVal ErrText As String) Handles MSD.NewError
		' Errors are reported under this plugin's name so the host can tell which plugin raised
		' them.
		WOPlugin.NotifyPluginError(MyName, ErrCode, ErrText)
	End Sub

    ''' <summary>
    ''' Fires once after load to hide the form, then stops itself.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Me.Hide()
        Timer1.Stop()
    End Sub
End Class
