' Part of the stand-in for the chat client (see PluginHost.vb): its plug-in factory and the
' plug-in object it hands out, in one.
Imports System.Globalization

Public Class clsHostPlugin
    Implements clsPluginFactory, clsWOPlugin

    ''' <summary>Set when the plug-in calls NotifyPluginReady.</summary>
    Public ReadOnly Ready As New ManualResetEvent(False)

#Region "Events"
    Public Event Connected As __clsWOPlugin_ConnectedEventEventHandler Implements __clsWOPlugin_Event.Connected
    Public Event Disconnected As __clsWOPlugin_DisconnectedEventEventHandler Implements __clsWOPlugin_Event.Disconnected
    Public Event ChatRequest As __clsWOPlugin_ChatRequestEventEventHandler Implements __clsWOPlugin_Event.ChatRequest
    Public Event ContactFromWhosOn As __clsWOPlugin_ContactFromWhosOnEventEventHandler Implements __clsWOPlugin_Event.ContactFromWhosOn
    Public Event UpdateContactClicked As __clsWOPlugin_UpdateContactClickedEventEventHandler Implements __clsWOPlugin_Event.UpdateContactClicked
    Public Event SearchContactClicked As __clsWOPlugin_SearchContactClickedEventEventHandler Implements __clsWOPlugin_Event.SearchContactClicked
    Public Event UpdatePluginSettings As __clsWOPlugin_UpdatePluginSettingsEventEventHandler Implements __clsWOPlugin_Event.UpdatePluginSettings
    Public Event ChatChange As __clsWOPlugin_ChatChangeEventEventHandler Implements __clsWOPlugin_Event.ChatChange
    Public Event CallbackChange As __clsWOPlugin_CallbackChangeEventEventHandler Implements __clsWOPlugin_Event.CallbackChange
    Public Event RequestOpenRecord As __clsWOPlugin_RequestOpenRecordEventEventHandler Implements __clsWOPlugin_Event.RequestOpenRecord
    Public Event SetConfiguration As __clsWOPlugin_SetConfigurationEventEventHandler Implements __clsWOPlugin_Event.SetConfiguration
    Public Event ShowConfiguration As __clsWOPlugin_ShowConfigurationEventEventHandler Implements __clsWOPlugin_Event.ShowConfiguration
    Public Event ContactFromPluginEvent As __clsWOPlugin_ContactFromPluginEventEventHandler Implements __clsWOPlugin_Event.ContactFromPluginEvent
    Public Event PluginReady As __clsWOPlugin_PluginReadyEventEventHandler Implements __clsWOPlugin_Event.PluginReady
    Public Event PluginLoggedIn As __clsWOPlugin_PluginLoggedInEventEventHandler Implements __clsWOPlugin_Event.PluginLoggedIn
    Public Event PluginSearchResultEvent As __clsWOPlugin_PluginSearchResultEventEventHandler Implements __clsWOPlugin_Event.PluginSearchResultEvent
    Public Event PluginError As __clsWOPlugin_PluginErrorEventEventHandler Implements __clsWOPlugin_Event.PluginError
    Public Event PluginCallbackChangeEvent As __clsWOPlugin_PluginCallbackChangeEventEventHandler Implements __clsWOPlugin_Event.PluginCallbackChangeEvent
    Public Event PluginConfigurationChangeEvent As __clsWOPlugin_PluginConfigurationChangeEventEventHandler Implements __clsWOPlugin_Event.PluginConfigurationChangeEvent
#End Region

    Public Function GetWOPlugin() As clsWOPlugin Implements clsPluginFactory.GetWOPlugin
        Return Me
    End Function

#Region "Calls from the plug-in"
    Public Sub NotifyPluginReady(ByRef PluginName As String) Implements _clsWOPlugin.NotifyPluginReady
        Print("NotifyPluginReady", PluginName)
        Ready.Set()
    End Sub

    Public Sub NotifyPluginLoggedIn(ByRef PluginName As String) Implements _clsWOPlugin.NotifyPluginLoggedIn
        Print("NotifyPluginLoggedIn", PluginName)
    End Sub

    Public Sub NotifyPluginError(ByRef PluginName As String, ByRef ErrCode As WOClientPlugin.PluginError, ByRef ErrText As String) Implements _clsWOPlugin.NotifyPluginError
        Print("NotifyPluginError", PluginName, ErrCode, ErrText)
    End Sub

    Public Sub ContactFromPlugin(ByRef VisitorContact As tpVisitorContact) Implements _clsWOPlugin.ContactFromPlugin
        Print("ContactFromPlugin", VisitorContact)
    End Sub

    Public Sub PluginSearchResult(ByRef SearchedText As String, ByRef ContactType As String, ByRef Contacts As Array) Implements _clsWOPlugin.PluginSearchResult
        Print("PluginSearchResult", SearchedText, ContactType, Contacts)
    End Sub

    Public Sub PluginConfigurationChange(ByRef PluginName As String, ByRef Setting As String) Implements _clsWOPlugin.PluginConfigurationChange
        Print("PluginConfigurationChange", PluginName, Setting)
    End Sub

    Public Sub PluginCallbackChange(ByRef CallbackSession As tpCallback) Implements _clsWOPlugin.PluginCallbackChange
        Print("PluginCallbackChange", CallbackSession)
    End Sub
#End Region

#Region "Lines"
    ''' <summary>
    ''' Raises the event named in Fields(0) with the arguments in the fields after it, on the
    ''' calling thread, as the client's events reach a plug-in from outside its UI thread.
    ''' </summary>
    Public Sub Raise(ByVal Fields() As String)
        Try
            Dim Info As EventInfo = GetType(__clsWOPlugin_Event).GetEvent(Fields(0), BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
            If Info Is Nothing Then
                Console.WriteLine("! no such event: " & Fields(0))
                Exit Sub
            End If
            Dim Params() As ParameterInfo = Info.EventHandlerType.GetMethod("Invoke").GetParameters
            Dim Args(Params.Length - 1) As Object
            For i As Integer = 0 To Params.Length - 1
                Args(i) = Parse(Params(i).ParameterType.GetElementType, If(i + 1 < Fields.Length, Fields(i + 1), ""))
            Next
            ' VB keeps an event's handlers in the hidden field <name>Event.
            Dim Handlers As [Delegate] = Me.GetType.GetField(Info.Name & "Event", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Me)
            If Handlers IsNot Nothing Then Handlers.DynamicInvoke(Args)
        Catch ex As Exception
            Dim Cause As Exception = If(ex.InnerException, ex)
            Console.WriteLine("! " & Fields(0) & vbTab & Cause.GetType.FullName & ": " & Cause.Message)
        End Try
    End Sub

    ''' <summary>A string as it stands, an enum by name, a structure from Field=Value;Field=Value.</summary>
    Private Function Parse(ByVal T As Type, ByVal Text As String) As Object
        If T Is GetType(String) Then Return Text
        If T.IsEnum Then Return [Enum].Parse(T, Text, True)
        ' Fields that are not given stay Nothing, as the client leaves an empty string. Held as
        ' ValueType, so that VB sets the fields of this box and not of a copy.
        Dim Value As ValueType = Activator.CreateInstance(T)
        For Each Pair As String In Text.Split(";"c).Where(Function(P) P.Contains("="))
            Dim Field As FieldInfo = T.GetField(Pair.Split("="c)(0), BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
            If Field Is Nothing Then Throw New ArgumentException("no such field: " & Pair)
            Field.SetValue(Value, Convert.ChangeType(Pair.Substring(Pair.IndexOf("="c) + 1), Field.FieldType, CultureInfo.InvariantCulture))
        Next
        Return Value
    End Function

    ''' <summary>Prints one call on one line: its name and each argument, tab-separated; a line break in a value as \n.</summary>
    Private Sub Print(ByVal Name As String, ByVal ParamArray Values() As Object)
        Console.WriteLine((Name & String.Concat(Values.Select(Function(V) vbTab & Show(V)))).Replace(vbCr, "").Replace(vbLf, "\n"))
    End Sub

    ''' <summary>
    ''' An array as its items, tab-separated; a structure of the type library as its fields that
    ''' hold something, as Field=Value;Field=Value; anything else as its text.
    ''' </summary>
    Private Function Show(ByVal Value As Object) As String
        If TypeOf Value Is Array Then Return String.Join(vbTab, CType(Value, Array).Cast(Of Object).Select(Function(V) Show(V)))
        If Value Is Nothing OrElse Value.GetType.IsEnum OrElse Value.GetType.Assembly IsNot GetType(clsWOPlugin).Assembly Then Return Convert.ToString(Value, CultureInfo.InvariantCulture)
        Return String.Join(";", From F In Value.GetType.GetFields Let V = Convert.ToString(F.GetValue(Value), CultureInfo.InvariantCulture) Where V <> "" Select F.Name & "=" & V)
    End Function
#End Region
End Class
