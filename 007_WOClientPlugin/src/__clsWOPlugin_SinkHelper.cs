/*
 * Takes each notification through one method per event and passes it on to the handler delegate
 * stored in the matching public field, doing nothing when that field is null. The delegate fields
 * are the only state the methods share. Code in the same assembly creates the object through the
 * internal constructor, which sets every field to null and the integer field to zero, and then
 * assigns delegates to the fields it wants. Every parameter goes by ref straight into the
 * delegate, so whatever a handler writes to an argument is what the caller sees once the method
 * returns.
 */
namespace WOClientPlugin {
    /// <summary>
    /// FHidden keeps this type out of type library listings. ClassInterfaceType.None means no class
    /// interface is produced for COM, so COM clients reach this object only through the interfaces
    /// it implements, here __clsWOPlugin. Being sealed, the dispatch methods below cannot be
    /// overridden.
    /// </summary>
    [System.Runtime.InteropServices.TypeLibType(System.Runtime.InteropServices.TypeLibTypeFlags.FHidden)]
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)]
    public sealed class __clsWOPlugin_SinkHelper : __clsWOPlugin {
        /// <summary>
        /// There is one delegate field for each event method below, in the same order. Assigning a
        /// field replaces any earlier handler, while combining with += keeps several, and a single
        /// Invoke call then runs each of them in turn.
        /// </summary>
        public __clsWOPlugin_ConnectedEventEventHandler m_ConnectedEventDelegate;
        public __clsWOPlugin_DisconnectedEventEventHandler m_DisconnectedEventDelegate;
        public __clsWOPlugin_ChatRequestEventEventHandler m_ChatRequestEventDelegate;
        public __clsWOPlugin_ContactFromWhosOnEventEventHandler m_ContactFromWhosOnEventDelegate;
        public __clsWOPlugin_UpdateContactClickedEventEventHandler m_UpdateContactClickedEventDelegate;
        public __clsWOPlugin_SearchContactClickedEventEventHandler m_SearchContactClickedEventDelegate;
        public __clsWOPlugin_UpdatePluginSettingsEventEventHandler m_UpdatePluginSettingsEventDelegate;
        public __clsWOPlugin_ChatChangeEventEventHandler m_ChatChangeEventDelegate;
        public __clsWOPlugin_CallbackChangeEventEventHandler m_CallbackChangeEventDelegate;
        public __clsWOPlugin_RequestOpenRecordEventEventHandler m_RequestOpenRecordEventDelegate;
        public __clsWOPlugin_SetConfigurationEventEventHandler m_SetConfigurationEventDelegate;
        public __clsWOPlugin_ShowConfigurationEventEventHandler m_ShowConfigurationEventDelegate;
        public __clsWOPlugin_ContactFromPluginEventEventHandler m_ContactFromPluginEventDelegate;
        public __clsWOPlugin_PluginReadyEventEventHandler m_PluginReadyEventDelegate;
        public __clsWOPlugin_PluginLoggedInEventEventHandler m_PluginLoggedInEventDelegate;
        public __clsWOPlugin_PluginSearchResultEventEventHandler m_PluginSearchResultEventDelegate;
        public __clsWOPlugin_PluginErrorEventEventHandler m_PluginErrorEventDelegate;
        public __clsWOPlugin_PluginCallbackChangeEventEventHandler m_PluginCallbackChangeEventDelegate;
        public __clsWOPlugin_PluginConfigurationChangeEventEventHandler m_PluginConfigurationChangeEventDelegate;
        /// <summary>
        /// The constructor sets this to zero, and since it is public, the code that owns this
        /// object can store an integer here next to the handlers.
        /// </summary>
        public int m_dwCookie;
        /// <summary>
        /// When no handler is set, the event is dropped without error. Otherwise the handler runs
        /// synchronously on the caller's thread, and any exception it throws reaches the caller.
        /// </summary>
        public void ConnectedEvent() {
            if ((this.m_ConnectedEventDelegate != null)) {
                this.m_ConnectedEventDelegate.Invoke();
            }
        }
        public void DisconnectedEvent() {
            if ((this.m_DisconnectedEventDelegate != null)) {
                this.m_DisconnectedEventDelegate.Invoke();
            }
        }
        /// <summary>
        /// Both strings are passed by reference, so if the handler assigns a or b, the new values
        /// are what the caller holds afterwards. With no handler, both stay as they were passed in.
        /// </summary>
        public void ChatRequestEvent(ref string a, ref string b) {
            if ((this.m_ChatRequestEventDelegate != null)) {
                this.m_ChatRequestEventDelegate.Invoke(ref a, ref b);
            }
        }
        /// <summary>
        /// The tpVisitorContact goes over by ref, so a handler may assign a different value to the
        /// caller's variable, not only change the one it was given. The same holds for every
        /// tpVisitorContact event below.
        /// </summary>
        public void ContactFromWhosOnEvent(ref tpVisitorContact a) {
            if ((this.m_ContactFromWhosOnEventDelegate != null)) {
                this.m_ContactFromWhosOnEventDelegate.Invoke(ref a);
            }
        }
        public void UpdateContactClickedEvent(ref tpVisitorContact a) {
            if ((this.m_UpdateContactClickedEventDelegate != null)) {
                this.m_UpdateContactClickedEventDelegate.Invoke(ref a);
            }
        }
        public void SearchContactClickedEvent(ref string a, ref string b) {
            if ((this.m_SearchContactClickedEventDelegate != null)) {
                this.m_SearchContactClickedEventDelegate.Invoke(ref a, ref b);
            }
        }
        /// <summary>
        /// The five strings reach the handler in the same order, a to e, with no names attached, so
        /// the handler must read them by position.
        /// </summary>
        public void UpdatePluginSettingsEvent(ref string a, ref string b, ref string c, ref string d, ref string e) {
            if ((this.m_UpdatePluginSettingsEventDelegate != null)) {
                this.m_UpdatePluginSettingsEventDelegate.Invoke(ref a, ref b, ref c, ref d, ref e);
            }
        }
        /// <summary>
        /// A contact and a chat session arrive in one call, so the handler receives both together
        /// and can replace either through its ref argument.
        /// </summary>
        public void ChatChangeEvent(ref tpVisitorContact a, ref tpChatSession b) {
            if ((this.m_ChatChangeEventDelegate != null)) {
                this.m_ChatChangeEventDelegate.Invoke(ref a, ref b);
            }
        }
        /// <summary>
        /// This works like ChatChangeEvent, but the second argument is a tpCallback instead of a
        /// chat session.
        /// </summary>
        public void CallbackChangeEvent(ref tpVisitorContact a, ref tpCallback b) {
            if ((this.m_CallbackChangeEventDelegate != null)) {
                this.m_CallbackChangeEventDelegate.Invoke(ref a, ref b);
            }
        }
        public void RequestOpenRecordEvent(ref tpVisitorContact a) {
            if ((this.m_RequestOpenRecordEventDelegate != null)) {
                this.m_RequestOpenRecordEventDelegate.Invoke(ref a);
            }
        }
        public void SetConfigurationEvent(ref string a, ref string b) {
            if ((this.m_SetConfigurationEventDelegate != null)) {
                this.m_SetConfigurationEventDelegate.Invoke(ref a, ref b);
            }
        }
        public void ShowConfigurationEvent(ref string a) {
            if ((this.m_ShowConfigurationEventDelegate != null)) {
                this.m_ShowConfigurationEventDelegate.Invoke(ref a);
            }
        }
        public void ContactFromPluginEvent(ref tpVisitorContact a) {
            if ((this.m_ContactFromPluginEventDelegate != null)) {
                this.m_ContactFromPluginEventDelegate.Invoke(ref a);
            }
        }
        public void PluginReadyEvent(ref string a) {
            if ((this.m_PluginReadyEventDelegate != null)) {
                this.m_PluginReadyEventDelegate.Invoke(ref a);
            }
        }
        public void PluginLoggedInEvent(ref string a) {
            if ((this.m_PluginLoggedInEventDelegate != null)) {
                this.m_PluginLoggedInEventDelegate.Invoke(ref a);
            }
        }
        /// <summary>
        /// Because c is a System.Array, its element type is not fixed here, and a handler must cast
        /// the elements itself. As it is held by ref, a handler may also assign a different array
        /// to hand back.
        /// </summary>
        public void PluginSearchResultEvent(ref string a, ref string b, ref System.Array c) {
            if ((this.m_PluginSearchResultEventDelegate != null)) {
                this.m_PluginSearchResultEventDelegate.Invoke(ref a, ref b, ref c);
            }
        }
        /// <summary>
        /// The PluginError value b sits between the two strings and is passed by ref like them, so
        /// a handler can change it too.
        /// </summary>
        public void PluginErrorEvent(ref string a, ref PluginError b, ref string c) {
            if ((this.m_PluginErrorEventDelegate != null)) {
                this.m_PluginErrorEventDelegate.Invoke(ref a, ref b, ref c);
            }
        }
        public void PluginCallbackChangeEvent(ref tpCallback a) {
            if ((this.m_PluginCallbackChangeEventDelegate != null)) {
                this.m_PluginCallbackChangeEventDelegate.Invoke(ref a);
            }
        }
        /// <summary>
        /// Like every other dispatch method this one returns nothing, so a handler can answer only
        /// by writing to its ref arguments.
        /// </summary>
        public void PluginConfigurationChangeEvent(ref string a, ref string b) {
            if ((this.m_PluginConfigurationChangeEventDelegate != null)) {
                this.m_PluginConfigurationChangeEventDelegate.Invoke(ref a, ref b);
            }
        }
        /// <summary>
        /// Being internal, only code in this assembly can create the object. Each field is set to
        /// the default it would already have, so a new object drops every event until handlers are
        /// assigned.
        /// </summary>
        internal __clsWOPlugin_SinkHelper() {
            this.m_dwCookie = 0;
            this.m_ConnectedEventDelegate = null;
            this.m_DisconnectedEventDelegate = null;
            this.m_ChatRequestEventDelegate = null;
            this.m_ContactFromWhosOnEventDelegate = null;
            this.m_UpdateContactClickedEventDelegate = null;
            this.m_SearchContactClickedEventDelegate = null;
            this.m_UpdatePluginSettingsEventDelegate = null;
            this.m_ChatChangeEventDelegate = null;
            this.m_CallbackChangeEventDelegate = null;
            this.m_RequestOpenRecordEventDelegate = null;
            this.m_SetConfigurationEventDelegate = null;
            this.m_ShowConfigurationEventDelegate = null;
            this.m_ContactFromPluginEventDelegate = null;
            this.m_PluginReadyEventDelegate = null;
            this.m_PluginLoggedInEventDelegate = null;
            this.m_PluginSearchResultEventDelegate = null;
            this.m_PluginErrorEventDelegate = null;
            this.m_PluginCallbackChangeEventDelegate = null;
            this.m_PluginConfigurationChangeEventDelegate = null;
        }
    }
}
