// The declarations of the client plug-in type library that the event provider and the sink
// helper use, and the provider's other half: its interface events and its Finalize.
namespace WOClientPlugin
{
    #region Types
    /// <summary>A visitor's contact record as the client and a CRM plug-in exchange it.</summary>
    public struct tpVisitorContact
    {
        /// <summary>
        /// Every field is a string, so a new record has all of them null rather than empty. The
        /// struct travels by ref through each delegate and sink method that takes it, so a handler
        /// that changes a field changes the caller's copy. In the tests, a ChatChange handler sets
        /// CRMType to "incident", and the contact the sink was called with reads "incident"
        /// afterwards.
        /// </summary>
        public string City, Company, Country, CRMID, CRMType, Domain, Email, Fax, FormData, FriendlyName, IP, Notes,
            OldCRMID, OldCRMType, ParentID, Phone, PostalCode, SiteKey, State, Street, UserName, WebAddress;
    }

    /// <summary>One chat session, handed to the plug-in when the chat changes.</summary>
    public struct tpChatSession
    {
        /// <summary>
        /// Both times are DateTime values, so a session made with new tpChatSession() holds
        /// DateTime.MinValue in each until they are set.
        /// </summary>
        public System.DateTime ChatStarted, ChatFinished;
        /// <summary>
        /// ChatState is a bare int, and no values for it are defined here.
        /// </summary>
        public int ChatState;
        public string ChatUID, Domain, IP, OperatorName, RequestedDepartment, RequestedLanguage, RequestedSkills, SiteKey,
            SurveyData, Text, UserName, VisitorName;
    }

    /// <summary>A visitor's call-back request; the plug-ins only pass it on.</summary>
    public struct tpCallback
    {
    }

    /// <summary>
    /// These are the error codes that NotifyPluginError takes and that the PluginError event
    /// carries.
    /// </summary>
    public enum PluginError
    {
        /// <summary>
        /// With no explicit values, NetworkError is 0 and QueryFailed is 1. Inserting a member
        /// ahead of them shifts the numbers that both sides see.
        /// </summary>
        NetworkError,
        QueryFailed
    }
    #endregion

    #region Event delegates
    /// <summary>
    /// Each delegate has the parameter list of the source-interface method with the same name, so a
    /// sink can pass its arguments straight to the handler. Every parameter is ref, so whatever a
    /// handler writes goes back out through the sink method to its caller.
    /// </summary>
    public delegate void __clsWOPlugin_ConnectedEventEventHandler();
    public delegate void __clsWOPlugin_DisconnectedEventEventHandler();
    public delegate void __clsWOPlugin_ChatRequestEventEventHandler(ref string a, ref string b);
    public delegate void __clsWOPlugin_ContactFromWhosOnEventEventHandler(ref tpVisitorContact VisitorContact);
    public delegate void __clsWOPlugin_UpdateContactClickedEventEventHandler(ref tpVisitorContact VisitorContact);
    public delegate void __clsWOPlugin_SearchContactClickedEventEventHandler(ref string ContactType, ref string SearchFor);
    public delegate void __clsWOPlugin_UpdatePluginSettingsEventEventHandler(ref string PluginName, ref string User, ref string Password, ref string URL, ref string Data);
    public delegate void __clsWOPlugin_ChatChangeEventEventHandler(ref tpVisitorContact VisitorContact, ref tpChatSession ChatSession);
    public delegate void __clsWOPlugin_CallbackChangeEventEventHandler(ref tpVisitorContact VisitorContact, ref tpCallback CallbackSession);
    public delegate void __clsWOPlugin_RequestOpenRecordEventEventHandler(ref tpVisitorContact VisitorContact);
    public delegate void __clsWOPlugin_SetConfigurationEventEventHandler(ref string PluginName, ref string Setting);
    public delegate void __clsWOPlugin_ShowConfigurationEventEventHandler(ref string PluginName);
    public delegate void __clsWOPlugin_ContactFromPluginEventEventHandler(ref tpVisitorContact VisitorContact);
    public delegate void __clsWOPlugin_PluginReadyEventEventHandler(ref string PluginName);
    public delegate void __clsWOPlugin_PluginLoggedInEventEventHandler(ref string PluginName);
    /// <summary>
    /// Contacts is an untyped System.Array, and nothing here fixes its element type or rank.
    /// </summary>
    public delegate void __clsWOPlugin_PluginSearchResultEventEventHandler(ref string SearchedText, ref string ContactType, ref System.Array Contacts);
    public delegate void __clsWOPlugin_PluginErrorEventEventHandler(ref string PluginName, ref PluginError ErrCode, ref string ErrText);
    public delegate void __clsWOPlugin_PluginCallbackChangeEventEventHandler(ref tpCallback CallbackSession);
    public delegate void __clsWOPlugin_PluginConfigurationChangeEventEventHandler(ref string PluginName, ref string Setting);
    #endregion

    #region Interfaces
    /// <summary>The source interface: one method per event, called on each advised sink.</summary>
    [System.Runtime.InteropServices.Guid("7DD5D1A0-AEE3-4C95-8D46-F52E2D2CFDB5")]
    public interface __clsWOPlugin
    {
        /// <summary>
        /// A connection point calls these methods on each advised sink. The tests look up the
        /// connection point by this interface's GUID and cast each advised sink to this type. When
        /// the methods are called through COM they are reached by their slot in this order, so
        /// reordering or inserting methods changes which handler a slot reaches.
        /// </summary>
        void ConnectedEvent();
        void DisconnectedEvent();
        void ChatRequestEvent(ref string a, ref string b);
        void ContactFromWhosOnEvent(ref tpVisitorContact a);
        void UpdateContactClickedEvent(ref tpVisitorContact a);
        void SearchContactClickedEvent(ref string a, ref string b);
        void UpdatePluginSettingsEvent(ref string a, ref string b, ref string c, ref string d, ref string e);
        void ChatChangeEvent(ref tpVisitorContact a, ref tpChatSession b);
        void CallbackChangeEvent(ref tpVisitorContact a, ref tpCallback b);
        void RequestOpenRecordEvent(ref tpVisitorContact a);
        void SetConfigurationEvent(ref string a, ref string b);
        void ShowConfigurationEvent(ref string a);
        void ContactFromPluginEvent(ref tpVisitorContact a);
        void PluginReadyEvent(ref string a);
        void PluginLoggedInEvent(ref string a);
        void PluginSearchResultEvent(ref string a, ref string b, ref System.Array c);
        void PluginErrorEvent(ref string a, ref PluginError b, ref string c);
        void PluginCallbackChangeEvent(ref tpCallback a);
        void PluginConfigurationChangeEvent(ref string a, ref string b);
    }

    /// <summary>
    /// The events of clsWOPlugin. An event whose short name is also a method of _clsWOPlugin keeps
    /// its "Event" suffix.
    /// </summary>
    [System.Runtime.InteropServices.ComEventInterface(typeof(__clsWOPlugin), typeof(__clsWOPlugin_EventProvider))]
    public interface __clsWOPlugin_Event
    {
        /// <summary>
        /// ComEventInterface names the source interface and the provider type, so a += or -= on any
        /// of these events is carried out by that provider. The tests show it advising one sink for
        /// each added handler.
        /// </summary>
        event __clsWOPlugin_ConnectedEventEventHandler Connected;
        event __clsWOPlugin_DisconnectedEventEventHandler Disconnected;
        event __clsWOPlugin_ChatRequestEventEventHandler ChatRequest;
        event __clsWOPlugin_ContactFromWhosOnEventEventHandler ContactFromWhosOn;
        event __clsWOPlugin_UpdateContactClickedEventEventHandler UpdateContactClicked;
        event __clsWOPlugin_SearchContactClickedEventEventHandler SearchContactClicked;
        event __clsWOPlugin_UpdatePluginSettingsEventEventHandler UpdatePluginSettings;
        event __clsWOPlugin_ChatChangeEventEventHandler ChatChange;
        event __clsWOPlugin_CallbackChangeEventEventHandler CallbackChange;
        event __clsWOPlugin_RequestOpenRecordEventEventHandler RequestOpenRecord;
        event __clsWOPlugin_SetConfigurationEventEventHandler SetConfiguration;
        event __clsWOPlugin_ShowConfigurationEventEventHandler ShowConfiguration;
        /// <summary>
        /// ContactFromPluginEvent, PluginSearchResultEvent, PluginCallbackChangeEvent and
        /// PluginConfigurationChangeEvent keep the suffix because _clsWOPlugin has
        /// ContactFromPlugin, PluginSearchResult, PluginCallbackChange and
        /// PluginConfigurationChange. clsWOPlugin inherits both interfaces, so the plain names
        /// would clash.
        /// </summary>
        event __clsWOPlugin_ContactFromPluginEventEventHandler ContactFromPluginEvent;
        event __clsWOPlugin_PluginReadyEventEventHandler PluginReady;
        event __clsWOPlugin_PluginLoggedInEventEventHandler PluginLoggedIn;
        event __clsWOPlugin_PluginSearchResultEventEventHandler PluginSearchResultEvent;
        /// <summary>
        /// PluginError needs no suffix because the method is NotifyPluginError. The event does
        /// share its name with the enum of error codes.
        /// </summary>
        event __clsWOPlugin_PluginErrorEventEventHandler PluginError;
        event __clsWOPlugin_PluginCallbackChangeEventEventHandler PluginCallbackChangeEvent;
        event __clsWOPlugin_PluginConfigurationChangeEventEventHandler PluginConfigurationChangeEvent;
    }

    /// <summary>What a plug-in tells the client.</summary>
    public interface _clsWOPlugin
    {
        /// <summary>
        /// These seven methods share their parameter lists with the event interface's PluginReady,
        /// PluginLoggedIn, PluginError, ContactFromPluginEvent, PluginSearchResultEvent,
        /// PluginConfigurationChangeEvent and PluginCallbackChangeEvent.
        /// </summary>
        void NotifyPluginReady(ref string PluginName);
        void NotifyPluginLoggedIn(ref string PluginName);
        void NotifyPluginError(ref string PluginName, ref PluginError ErrCode, ref string ErrText);
        void ContactFromPlugin(ref tpVisitorContact VisitorContact);
        void PluginSearchResult(ref string SearchedText, ref string ContactType, ref System.Array Contacts);
        void PluginConfigurationChange(ref string PluginName, ref string Setting);
        void PluginCallbackChange(ref tpCallback CallbackSession);
    }

    /// <summary>The plug-in object the client hands out: its methods and its events.</summary>
    public interface clsWOPlugin : _clsWOPlugin, __clsWOPlugin_Event
    {
    }

    /// <summary>The client's running object that plug-ins get with GetObject.</summary>
    public interface clsPluginFactory
    {
        /// <summary>
        /// Returns the plug-in object as clsWOPlugin, so one reference gives both the _clsWOPlugin
        /// methods and the events.
        /// </summary>
        clsWOPlugin GetWOPlugin();
    }
    #endregion

    internal sealed partial class __clsWOPlugin_EventProvider
    {
        #region __clsWOPlugin_Event events
        /// <summary>
        /// Each event is implemented explicitly, so += and -= work only through a
        /// __clsWOPlugin_Event reference, as in the tests. Every accessor hands the delegate to the
        /// provider's own add_ or remove_ method for that event. The tests show that each add
        /// advises a new sink, even for a handler already added, and that each remove unadvises one
        /// sink holding that handler.
        /// </summary>
        event __clsWOPlugin_ConnectedEventEventHandler __clsWOPlugin_Event.Connected { add { add_ConnectedEvent(value); } remove { remove_ConnectedEvent(value); } }
        event __clsWOPlugin_DisconnectedEventEventHandler __clsWOPlugin_Event.Disconnected { add { add_DisconnectedEvent(value); } remove { remove_DisconnectedEvent(value); } }
        event __clsWOPlugin_ChatRequestEventEventHandler __clsWOPlugin_Event.ChatRequest { add { add_ChatRequestEvent(value); } remove { remove_ChatRequestEvent(value); } }
        event __clsWOPlugin_ContactFromWhosOnEventEventHandler __clsWOPlugin_Event.ContactFromWhosOn { add { add_ContactFromWhosOnEvent(value); } remove { remove_ContactFromWhosOnEvent(value); } }
        event __clsWOPlugin_UpdateContactClickedEventEventHandler __clsWOPlugin_Event.UpdateContactClicked { add { add_UpdateContactClickedEvent(value); } remove { remove_UpdateContactClickedEvent(value); } }
        event __clsWOPlugin_SearchContactClickedEventEventHandler __clsWOPlugin_Event.SearchContactClicked { add { add_SearchContactClickedEvent(value); } remove { remove_SearchContactClickedEvent(value); } }
        event __clsWOPlugin_UpdatePluginSettingsEventEventHandler __clsWOPlugin_Event.UpdatePluginSettings { add { add_UpdatePluginSettingsEvent(value); } remove { remove_UpdatePluginSettingsEvent(value); } }
        event __clsWOPlugin_ChatChangeEventEventHandler __clsWOPlugin_Event.ChatChange { add { add_ChatChangeEvent(value); } remove { remove_ChatChangeEvent(value); } }
        event __clsWOPlugin_CallbackChangeEventEventHandler __clsWOPlugin_Event.CallbackChange { add { add_CallbackChangeEvent(value); } remove { remove_CallbackChangeEvent(value); } }
        event __clsWOPlugin_RequestOpenRecordEventEventHandler __clsWOPlugin_Event.RequestOpenRecord { add { add_RequestOpenRecordEvent(value); } remove { remove_RequestOpenRecordEvent(value); } }
        event __clsWOPlugin_SetConfigurationEventEventHandler __clsWOPlugin_Event.SetConfiguration { add { add_SetConfigurationEvent(value); } remove { remove_SetConfigurationEvent(value); } }
        event __clsWOPlugin_ShowConfigurationEventEventHandler __clsWOPlugin_Event.ShowConfiguration { add { add_ShowConfigurationEvent(value); } remove { remove_ShowConfigurationEvent(value); } }
        event __clsWOPlugin_ContactFromPluginEventEventHandler __clsWOPlugin_Event.ContactFromPluginEvent { add { add_ContactFromPluginEvent(value); } remove { remove_ContactFromPluginEvent(value); } }
        event __clsWOPlugin_PluginReadyEventEventHandler __clsWOPlugin_Event.PluginReady { add { add_PluginReadyEvent(value); } remove { remove_PluginReadyEvent(value); } }
        event __clsWOPlugin_PluginLoggedInEventEventHandler __clsWOPlugin_Event.PluginLoggedIn { add { add_PluginLoggedInEvent(value); } remove { remove_PluginLoggedInEvent(value); } }
        event __clsWOPlugin_PluginSearchResultEventEventHandler __clsWOPlugin_Event.PluginSearchResultEvent { add { add_PluginSearchResultEvent(value); } remove { remove_PluginSearchResultEvent(value); } }
        event __clsWOPlugin_PluginErrorEventEventHandler __clsWOPlugin_Event.PluginError { add { add_PluginErrorEvent(value); } remove { remove_PluginErrorEvent(value); } }
        event __clsWOPlugin_PluginCallbackChangeEventEventHandler __clsWOPlugin_Event.PluginCallbackChangeEvent { add { add_PluginCallbackChangeEvent(value); } remove { remove_PluginCallbackChangeEvent(value); } }
        event __clsWOPlugin_PluginConfigurationChangeEventEventHandler __clsWOPlugin_Event.PluginConfigurationChangeEvent { add { add_PluginConfigurationChangeEvent(value); } remove { remove_PluginConfigurationChangeEvent(value); } }
        #endregion

        /// <summary>
        /// Unadvises every sink still attached and lets go of the connection point. Dispose calls
        /// it; like a finalizer it lets no exception out.
        /// </summary>
        public void Finalize()
        {
            // Locking the provider itself keeps two Finalize calls, or any other code that locks
            // this object, from running the unadvise loop at the same time.
            System.Threading.Monitor.Enter(this);
            try
            {
                // Without a connection point there is nothing to unadvise or release, so the
                // method only takes and drops the lock.
                if (m_ConnectionPoint != null)
                {
                    // Each sink helper's cookie goes back to Unadvise so the connection point
                    // stops calling that sink, but the list of helpers is not cleared here. If one
                    // Unadvise throws, the rest of the loop and the release are skipped and the
                    // exception is swallowed below.
                    foreach (__clsWOPlugin_SinkHelper SinkHelper in m_aEventSinkHelpers)
                        m_ConnectionPoint.Unadvise(SinkHelper.m_dwCookie);
                    // ReleaseComObject throws ArgumentException for an object that is not a COM
                    // object, such as the managed connection point in the tests. By then the loop
                    // has already unadvised every sink, and the catch swallows the exception.
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                }
            }
            catch (System.Exception)
            {
            }
            finally
            {
                // Exit sits in finally so the lock is released even when Unadvise or
                // ReleaseComObject throws.
                System.Threading.Monitor.Exit(this);
            }
        }
    }
}
