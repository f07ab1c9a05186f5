/*
 * Connects .NET handlers to the outgoing events of a COM object through a connection point. The
 * constructor only stores the object as an IConnectionPointContainer. The first add_ call runs
 * Init, which looks up the connection point for the __clsWOPlugin interface and creates the list
 * of sink helpers. Each add_ method advises one new __clsWOPlugin_SinkHelper that carries a single
 * handler, and records the cookie it gets back. Each remove_ method unadvises the first helper
 * whose field for that event equals the given handler, and once no helpers of any event remain it
 * releases the connection point. All add_ and remove_ methods hold a monitor on the instance, so
 * they never interleave.
 */
namespace WOClientPlugin
{
    internal sealed partial class __clsWOPlugin_EventProvider : __clsWOPlugin_Event, System.IDisposable
    {
        #region __clsWOPlugin_EventProvider Members
        /// <summary>
        /// Looks up the connection point for the sink interface and starts an empty helper list. It
        /// is called only from the add_ methods, under the instance monitor, and only while
        /// m_ConnectionPoint is null: at first use, and again after the last remove_ has released
        /// the point. If the container has no such connection point, FindConnectionPoint throws,
        /// neither field is set, and the calling add_ passes the exception on once its finally has
        /// exited the monitor.
        /// </summary>
        private void Init()
        {
            System.Runtime.InteropServices.ComTypes.IConnectionPoint ConnectionPoint = null;
            // Interface ID that the sinks implement.
            System.Guid Guid = typeof(__clsWOPlugin).GUID;
            // The interface ID is passed by ref to match the COM signature, which takes a pointer
            // to the IID. The connection point comes back through the local.
            m_ConnectionPointContainer.FindConnectionPoint(ref Guid, out ConnectionPoint);
            // Later add_ calls test this field to skip Init, so every following subscription
            // reuses this same connection point.
            m_ConnectionPoint = ConnectionPoint;
            // Whenever Init runs, this field is also null, because the two fields are set together
            // here and cleared together in the remove_ methods. No recorded helper is lost by
            // replacing it.
            m_aEventSinkHelpers = new System.Collections.ArrayList();
        }

        #region __clsWOPlugin_Event Members

        /// <summary>
        /// Subscribes a handler to the connected event by giving the COM source its own sink
        /// helper. Each call makes a separate helper and a separate connection. Adding the same
        /// delegate twice therefore leaves two helpers with two cookies, and two
        /// remove_ConnectedEvent calls are needed to detach both.
        /// </summary>
        public void add_ConnectedEvent(__clsWOPlugin_ConnectedEventEventHandler NewDelegate)
        {
            // The monitor on this instance serializes every add_ and remove_ method. Init cannot
            // run twice at once, and two threads never change the helper list together.
            System.Threading.Monitor.Enter(this);
            try
            {
                // Lazy set-up: the first subscription to any event connects, and later ones reuse
                // the connection point.
                if (m_ConnectionPoint == null)
                    Init();
                // The helper is the object the COM source calls back. The delegate field set on it
                // decides which handler it carries.
                __clsWOPlugin_SinkHelper NewSinkHelper = new __clsWOPlugin_SinkHelper();
                // The 0 is only a starting value; Advise overwrites it with the cookie the
                // connection point issues.
                System.Int32 pdwCookie = 0;
                // Advise hands the helper to the COM source, which keeps it as a sink until
                // Unadvise is called with the returned cookie. If Advise throws, the helper is
                // never stored and the list stays as it was.
                m_ConnectionPoint.Advise(NewSinkHelper, out pdwCookie);
                // The cookie is kept on the helper because Unadvise needs this exact value to end
                // this one connection.
                NewSinkHelper.m_dwCookie = pdwCookie;
                // Only the connected-event field is set here. When the remove_ methods scan the
                // list, this helper counts as a connected-event subscription.
                NewSinkHelper.m_ConnectedEventDelegate = NewDelegate;
                // The list is the only place the cookie is kept. A helper missing from it could
                // never be unadvised by this class.
                m_aEventSinkHelpers.Add(NewSinkHelper);
            }
            finally
            {
                // Runs even when Init or Advise throws, so a failed subscription never leaves the
                // monitor held.
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Detaches one earlier subscription of the given handler from the connected event. The
        /// helpers are scanned in the order they were added; the first whose connected-event
        /// delegate equals OldDelegate is unadvised, and the scan stops. A handler that is not
        /// found changes nothing, and neither does a call made before any add_.
        /// </summary>
        public void remove_ConnectedEvent(__clsWOPlugin_ConnectedEventEventHandler OldDelegate)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                // Null means either no subscription has been made yet, or the last one was removed
                // and everything was released.
                if (m_aEventSinkHelpers != null)
                {
                    // l is the count before any removal. Both the loop bound and the teardown test
                    // below use this value.
                    System.Int32 l = m_aEventSinkHelpers.Count;
                    System.Int32 i = 0;
                    // Guards the do-while, which would otherwise read index 0 of an empty list.
                    // The list can be empty but not null when Init succeeded and the Advise that
                    // followed threw.
                    if (0 < l)
                        do
                        {
                            // The cast holds because only the add_ methods put entries in this
                            // list, and each adds a __clsWOPlugin_SinkHelper.
                            __clsWOPlugin_SinkHelper curSinkHelper = (__clsWOPlugin_SinkHelper)m_aEventSinkHelpers[i];
                            // The null test skips helpers with no connected-event handler, such as
                            // those added for other events. Delegate.Equals matches a delegate
                            // with the same target and method, so a new delegate built from the
                            // same method on the same object also matches. A null OldDelegate
                            // matches nothing.
                            if ((curSinkHelper.m_ConnectedEventDelegate != null) && (curSinkHelper.m_ConnectedEventDelegate.Equals(OldDelegate)))
                            {
                                // Removing the entry shifts the later entries down by one. The
                                // loop stops right after this, so the shifted indices are never
                                // read.
                                m_aEventSinkHelpers.RemoveAt(i);
                                // Tells the COM source to stop calling this helper, identified by
                                // the cookie from its own Advise.
                                m_ConnectionPoint.Unadvise(curSinkHelper.m_dwCookie);
                                // Because l was taken before RemoveAt, l <= 1 means the list has
                                // just become empty. Example: with one helper, l = 1, the match at
                                // i = 0 is removed and the point is released. With three helpers,
                                // l = 3 and the point stays.
                                if (l <= 1)
                                {
                                    // Drops the runtime wrapper's reference on the connection
                                    // point now, instead of waiting for garbage collection.
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                    // Nulling both fields returns the object to its
                                    // just-constructed state, so the next add_ call of any kind
                                    // runs Init again.
                                    m_ConnectionPoint = null;
                                    m_aEventSinkHelpers = null;
                                }
                                // Only the first match is removed per call, even if the same
                                // handler was added more than once.
                                break;
                            }
                            i = i + 1;
                        } while (i < l);
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        /// <summary>
        /// Subscribes a handler to the disconnected event with a dedicated sink helper. This does
        /// not need any connected-event subscription to exist first. If it is the first
        /// subscription of all, this call is the one that connects through Init.
        /// </summary>
        public void add_DisconnectedEvent(__clsWOPlugin_DisconnectedEventEventHandler NewDelegate)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint == null)
                    Init();
                __clsWOPlugin_SinkHelper NewSinkHelper = new __clsWOPlugin_SinkHelper();
                System.Int32 pdwCookie = 0;
                // The connection point is shared with every other event kind; each Advise here
                // adds one more sink to it.
                m_ConnectionPoint.Advise(NewSinkHelper, out pdwCookie);
                NewSinkHelper.m_dwCookie = pdwCookie;
                // This is the field remove_DisconnectedEvent compares against, so a handler added
                // here can only be detached through that method.
                NewSinkHelper.m_DisconnectedEventDelegate = NewDelegate;
                // Appending keeps subscription order, which is also the order the remove_ methods
                // scan in.
                m_aEventSinkHelpers.Add(NewSinkHelper);
            }
            finally
            {
                // Exits the monitor whether or not the subscription succeeded.
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Mirrors remove_ConnectedEvent but matches on the disconnected-event field. Trace: the
        /// list is [A added by add_ConnectedEvent, B holding h2, C holding h3], and remove(h3) is
        /// called. l = 3. At i = 0, A was not added here and is skipped. At i = 1, h2 is not h3. At
        /// i = 2, C matches, is removed and unadvised. Since l = 3 &gt; 1, the point stays and the
        /// list is left as [A, B].
        /// </summary>
        public void remove_DisconnectedEvent(__clsWOPlugin_DisconnectedEventEventHandler OldDelegate)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                // A call arriving after full teardown finds null here and returns without touching
                // the connection point.
                if (m_aEventSinkHelpers != null)
                {
                    System.Int32 l = m_aEventSinkHelpers.Count;
                    System.Int32 i = 0;
                    if (0 < l)
                        do
                        {
                            __clsWOPlugin_SinkHelper curSinkHelper = (__clsWOPlugin_SinkHelper)m_aEventSinkHelpers[i];
                            if ((curSinkHelper.m_DisconnectedEventDelegate != null) && (curSinkHelper.m_DisconnectedEventDelegate.Equals(OldDelegate)))
                            {
                                m_aEventSinkHelpers.RemoveAt(i);
                                m_ConnectionPoint.Unadvise(curSinkHelper.m_dwCookie);
                                // Teardown counts helpers of every event, not just disconnected
                                // ones: a single remaining connected-event helper keeps the point
                                // alive.
                                if (l <= 1)
                                {
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                    m_ConnectionPoint = null;
                                    m_aEventSinkHelpers = null;
                                }
                                // Leaves the loop so that no index past the removed entry is read.
                                break;
                            }
                            i = i + 1;
                        } while (i < l);
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        /// <summary>
        /// Subscribes a handler to the chat-request event. If Advise throws, the finally still
        /// exits the monitor, and the unstored helper has no cookie that would need undoing.
        /// </summary>
        public void add_ChatRequestEvent(__clsWOPlugin_ChatRequestEventEventHandler NewDelegate)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                // Same lazy check as the other add_ methods; it connects only when no connection
                // point is held.
                if (m_ConnectionPoint == null)
                    Init();
                __clsWOPlugin_SinkHelper NewSinkHelper = new __clsWOPlugin_SinkHelper();
                System.Int32 pdwCookie = 0;
                // Each Advise issues a fresh cookie, so two helpers carrying the same handler can
                // still be unadvised separately.
                m_ConnectionPoint.Advise(NewSinkHelper, out pdwCookie);
                NewSinkHelper.m_dwCookie = pdwCookie;
                NewSinkHelper.m_ChatRequestEventDelegate = NewDelegate;
                // From here on the helper's chat-request field is what remove_ChatRequestEvent
                // matches against.
                m_aEventSinkHelpers.Add(NewSinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Detaches the first chat-request helper whose delegate equals OldDelegate. For a null
        /// OldDelegate, or one never added here, Equals finds no match, the loop ends with i equal
        /// to l, and nothing changes.
        /// </summary>
        public void remove_ChatRequestEvent(__clsWOPlugin_ChatRequestEventEventHandler OldDelegate)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_aEventSinkHelpers != null)
                {
                    System.Int32 l = m_aEventSinkHelpers.Count;
                    System.Int32 i = 0;
                    if (0 < l)
                        do
                        {
                            __clsWOPlugin_SinkHelper curSinkHelper = (__clsWOPlugin_SinkHelper)m_aEventSinkHelpers[i];
                            // A handler added through a different add_ method is not found here,
                            // because only the chat-request field is compared.
                            if ((curSinkHelper.m_ChatRequestEventDelegate != null) && (curSinkHelper.m_ChatRequestEventDelegate.Equals(OldDelegate)))
                            {
                                m_aEventSinkHelpers.RemoveAt(i);
                                m_ConnectionPoint.Unadvise(curSinkHelper.m_dwCookie);
                                // Teardown depends on the total of all helpers. With one
                                // chat-request helper and one chat-change helper, l = 2, so
                                // removing the chat-request one keeps the connection point for the
                                // other.
                                if (l <= 1)
                                {
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                    m_ConnectionPoint = null;
                                    m_aEventSinkHelpers = null;
                                }
                                // Stops after one removal; a second subscription of the same
                                // handler stays advised.
                                break;
                            }
                            i = i + 1;
                        } while (i < l);
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        /// <summary>
        /// Subscribes a handler to the contact-from-WhosOn event. The class creates one helper per
        /// handler, not one per event, so ten handlers spread across any events mean ten sinks on
        /// one connection point.
        /// </summary>
        public void add_ContactFromWhosOnEvent(__clsWOPlugin_ContactFromWhosOnEventEventHandler NewDelegate)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint == null)
                    Init();
                __clsWOPlugin_SinkHelper NewSinkHelper = new __clsWOPlugin_SinkHelper();
                System.Int32 pdwCookie = 0;
                // Advises on the shared point; if this is the first helper since a teardown, the
                // point was just found again by Init.
                m_ConnectionPoint.Advise(NewSinkHelper, out pdwCookie);
                NewSinkHelper.m_dwCookie = pdwCookie;
                // Only this field is set, which ties the helper to remove_ContactFromWhosOnEvent.
                NewSinkHelper.m_ContactFromWhosOnEventDelegate = NewDelegate;
                m_aEventSinkHelpers.Add(NewSinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Detaches the first contact-from-WhosOn helper holding OldDelegate, following the same
        /// scan, unadvise and teardown steps as the other remove_ methods.
        /// </summary>
        public void remove_ContactFromWhosOnEvent(__clsWOPlugin_ContactFromWhosOnEventEventHandler OldDelegate)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_aEventSinkHelpers != null)
                {
                    System.Int32 l = m_aEventSinkHelpers.Count;
                    System.Int32 i = 0;
                    if (0 < l)
                        do
                        {
                            __clsWOPlugin_SinkHelper curSinkHelper = (__clsWOPlugin_SinkHelper)m_aEventSinkHelpers[i];
                            if ((curSinkHelper.m_ContactFromWhosOnEventDelegate != null) && (curSinkHelper.m_ContactFromWhosOnEventDelegate.Equals(OldDelegate)))
                            {
                                m_aEventSinkHelpers.RemoveAt(i);
                                // The entry is already out of the list when Unadvise runs. If
                                // Unadvise throws, the finally exits the monitor and the exception
                                // reaches the caller.
                                m_ConnectionPoint.Unadvise(curSinkHelper.m_dwCookie);
                                // True only when this helper was the last one left of any event
                                // kind.
                                if (l <= 1)
                                {
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                    m_ConnectionPoint = null;
                                    m_aEventSinkHelpers = null;
                                }
                                break;
                            }
                            i = i + 1;
                        } while (i < l);
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        /// <summary>
        /// Subscribes a handler to the update-contact-clicked event. The monitor is taken on the
        /// instance itself, so any other code that locks this object also waits for, and blocks,
        /// this call.
        /// </summary>
        public void add_UpdateContactClickedEvent(__clsWOPlugin_UpdateContactClickedEventEventHandler NewDelegate)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint == null)
                    Init();
                __clsWOPlugin_SinkHelper NewSinkHelper = new __clsWOPlugin_SinkHelper();
                System.Int32 pdwCookie = 0;
                // The returned cookie is unique to this sink on this connection point.
                m_ConnectionPoint.Advise(NewSinkHelper, out pdwCookie);
                NewSinkHelper.m_dwCookie = pdwCookie;
                NewSinkHelper.m_UpdateContactClickedEventDelegate = NewDelegate;
                // Recorded so the matching remove_ call can find the helper and its cookie.
                m_aEventSinkHelpers.Add(NewSinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Detaches the first update-contact-clicked helper holding OldDelegate. Trace with one
        /// entry X holding h and remove(h): l = 1, X matches at i = 0, the list becomes empty, and
        /// Unadvise gets X's cookie. Since l &lt;= 1, ReleaseComObject runs and both fields become
        /// null.
        /// </summary>
        public void remove_UpdateContactClickedEvent(__clsWOPlugin_UpdateContactClickedEventEventHandler OldDelegate)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_aEventSinkHelpers != null)
                {
                    // Captured once; RemoveAt below does not change this local.
                    System.Int32 l = m_aEventSinkHelpers.Count;
                    System.Int32 i = 0;
                    if (0 < l)
                        do
                        {
                            __clsWOPlugin_SinkHelper curSinkHelper = (__clsWOPlugin_SinkHelper)m_aEventSinkHelpers[i];
                            if ((curSinkHelper.m_UpdateContactClickedEventDelegate != null) && (curSinkHelper.m_UpdateContactClickedEventDelegate.Equals(OldDelegate)))
                            {
                                m_aEventSinkHelpers.RemoveAt(i);
                                m_ConnectionPoint.Unadvise(curSinkHelper.m_dwCookie);
                                if (l <= 1)
                                {
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                    m_ConnectionPoint = null;
                                    // With this field null, a repeated remove call stops at the
                                    // null check instead of scanning.
                                    m_aEventSinkHelpers = null;
                                }
                                break;
                            }
                            i = i + 1;
                        } while (i < l);
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        /// <summary>
        /// Subscribes a handler to the search-contact-clicked event. After a full teardown, this
        /// call reconnects through Init, which calls FindConnectionPoint again on the stored
        /// container.
        /// </summary>
        public void add_SearchContactClickedEvent(__clsWOPlugin_SearchContactClickedEventEventHandler NewDelegate)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint == null)
                    Init();
                __clsWOPlugin_SinkHelper NewSinkHelper = new __clsWOPlugin_SinkHelper();
                System.Int32 pdwCookie = 0;
                // If this throws after Init succeeded, the connection point and empty list stay
                // set, and the next add_ reuses them without calling Init.
                m_ConnectionPoint.Advise(NewSinkHelper, out pdwCookie);
                NewSinkHelper.m_dwCookie = pdwCookie;
                NewSinkHelper.m_SearchContactClickedEventDelegate = NewDelegate;
                // Entries are only ever appended here and removed by the remove_ methods.
                m_aEventSinkHelpers.Add(NewSinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Detaches the first search-contact-clicked helper holding OldDelegate. For multicast
        /// delegates, Equals matches only an identical invocation list. Passing one part of a
        /// combined delegate that was added as a whole therefore matches nothing.
        /// </summary>
        public void remove_SearchContactClickedEvent(__clsWOPlugin_SearchContactClickedEventEventHandler OldDelegate)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_aEventSinkHelpers != null)
                {
                    System.Int32 l = m_aEventSinkHelpers.Count;
                    System.Int32 i = 0;
                    if (0 < l)
                        do
                        {
                            __clsWOPlugin_SinkHelper curSinkHelper = (__clsWOPlugin_SinkHelper)m_aEventSinkHelpers[i];
                            // Compared by value through Equals, not by reference, so the caller
                            // need not keep the original delegate instance.
                            if ((curSinkHelper.m_SearchContactClickedEventDelegate != null) && (curSinkHelper.m_SearchContactClickedEventDelegate.Equals(OldDelegate)))
                            {
                                m_aEventSinkHelpers.RemoveAt(i);
                                m_ConnectionPoint.Unadvise(curSinkHelper.m_dwCookie);
                                if (l <= 1)
                                {
                                    // After this the runtime wrapper for the point may no longer
                                    // be used, which is why the field is nulled right after.
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                    m_ConnectionPoint = null;
                                    m_aEventSinkHelpers = null;
                                }
                                break;
                            }
                            i = i + 1;
                        } while (i < l);
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        /// <summary>
        /// Subscribes a handler to the update-plugin-settings event with its own helper and cookie,
        /// following the same locked sequence of lazy Init, Advise and append.
        /// </summary>
        public void add_UpdatePluginSettingsEvent(__clsWOPlugin_UpdatePluginSettingsEventEventHandler NewDelegate)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint == null)
                    Init();
                __clsWOPlugin_SinkHelper NewSinkHelper = new __clsWOPlugin_SinkHelper();
                System.Int32 pdwCookie = 0;
                // The sink is live from this call on, even though its delegate field is only set
                // on the next lines.
                m_ConnectionPoint.Advise(NewSinkHelper, out pdwCookie);
                NewSinkHelper.m_dwCookie = pdwCookie;
                NewSinkHelper.m_UpdatePluginSettingsEventDelegate = NewDelegate;
                // The list length now equals the number of active subscriptions across all events.
                m_aEventSinkHelpers.Add(NewSinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Detaches the first update-plugin-settings helper holding OldDelegate, leaving every
        /// other helper and the connection point untouched unless this was the last helper.
        /// </summary>
        public void remove_UpdatePluginSettingsEvent(__clsWOPlugin_UpdatePluginSettingsEventEventHandler OldDelegate)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_aEventSinkHelpers != null)
                {
                    System.Int32 l = m_aEventSinkHelpers.Count;
                    System.Int32 i = 0;
                    if (0 < l)
                        do
                        {
                            __clsWOPlugin_SinkHelper curSinkHelper = (__clsWOPlugin_SinkHelper)m_aEventSinkHelpers[i];
                            // Both parts of the test are needed: the null check skips helpers for
                            // other events before Equals is called.
                            if ((curSinkHelper.m_UpdatePluginSettingsEventDelegate != null) && (curSinkHelper.m_UpdatePluginSettingsEventDelegate.Equals(OldDelegate)))
                            {
                                m_aEventSinkHelpers.RemoveAt(i);
                                m_ConnectionPoint.Unadvise(curSinkHelper.m_dwCookie);
                                // Example: with helpers for settings, chat-change and error
                                // events, l = 3, so removing the settings helper leaves two and
                                // the point stays connected.
                                if (l <= 1)
                                {
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                    m_ConnectionPoint = null;
                                    m_aEventSinkHelpers = null;
                                }
                                break;
                            }
                            i = i + 1;
                        } while (i < l);
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        /// <summary>
        /// Subscribes a handler to the chat-change event. Calling it again with the same handler
        /// adds a second helper rather than reusing the first.
        /// </summary>
        public void add_ChatChangeEvent(__clsWOPlugin_ChatChangeEventEventHandler NewDelegate)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint == null)
                    Init();
                __clsWOPlugin_SinkHelper NewSinkHelper = new __clsWOPlugin_SinkHelper();
                System.Int32 pdwCookie = 0;
                // Advise is called while the monitor is held, so no remove_ can release the point
                // in the middle of this step.
                m_ConnectionPoint.Advise(NewSinkHelper, out pdwCookie);
                NewSinkHelper.m_dwCookie = pdwCookie;
                NewSinkHelper.m_ChatChangeEventDelegate = NewDelegate;
                // The helper is recorded only after Advise has succeeded, so every listed helper
                // has a valid cookie.
                m_aEventSinkHelpers.Add(NewSinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Detaches the first chat-change helper holding OldDelegate; if none matches, the call
        /// returns with the list and the connection point as they were.
        /// </summary>
        public void remove_ChatChangeEvent(__clsWOPlugin_ChatChangeEventEventHandler OldDelegate)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_aEventSinkHelpers != null)
                {
                    System.Int32 l = m_aEventSinkHelpers.Count;
                    System.Int32 i = 0;
                    if (0 < l)
                        do
                        {
                            __clsWOPlugin_SinkHelper curSinkHelper = (__clsWOPlugin_SinkHelper)m_aEventSinkHelpers[i];
                            if ((curSinkHelper.m_ChatChangeEventDelegate != null) && (curSinkHelper.m_ChatChangeEventDelegate.Equals(OldDelegate)))
                            {
                                // Removal comes before Unadvise, so the list stops referring to
                                // the helper either way.
                                m_aEventSinkHelpers.RemoveAt(i);
                                m_ConnectionPoint.Unadvise(curSinkHelper.m_dwCookie);
                                if (l <= 1)
                                {
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                    m_ConnectionPoint = null;
                                    m_aEventSinkHelpers = null;
                                }
                                // Leaves the scan after one removal.
                                break;
                            }
                            i = i + 1;
                        } while (i < l);
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        /// <summary>
        /// Subscribes a handler to the callback-change event. This is distinct from
        /// add_PluginCallbackChangeEvent; each uses its own delegate field on the helper.
        /// </summary>
        public void add_CallbackChangeEvent(__clsWOPlugin_CallbackChangeEventEventHandler NewDelegate)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint == null)
                    Init();
                __clsWOPlugin_SinkHelper NewSinkHelper = new __clsWOPlugin_SinkHelper();
                System.Int32 pdwCookie = 0;
                m_ConnectionPoint.Advise(NewSinkHelper, out pdwCookie);
                NewSinkHelper.m_dwCookie = pdwCookie;
                // Sets the callback-change field, which remove_CallbackChangeEvent checks;
                // remove_PluginCallbackChangeEvent does not look at it.
                NewSinkHelper.m_CallbackChangeEventDelegate = NewDelegate;
                m_aEventSinkHelpers.Add(NewSinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Detaches the first callback-change helper holding OldDelegate. A handler added through
        /// add_PluginCallbackChangeEvent is not matched here.
        /// </summary>
        public void remove_CallbackChangeEvent(__clsWOPlugin_CallbackChangeEventEventHandler OldDelegate)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_aEventSinkHelpers != null)
                {
                    System.Int32 l = m_aEventSinkHelpers.Count;
                    System.Int32 i = 0;
                    if (0 < l)
                        do
                        {
                            __clsWOPlugin_SinkHelper curSinkHelper = (__clsWOPlugin_SinkHelper)m_aEventSinkHelpers[i];
                            if ((curSinkHelper.m_CallbackChangeEventDelegate != null) && (curSinkHelper.m_CallbackChangeEventDelegate.Equals(OldDelegate)))
                            {
                                m_aEventSinkHelpers.RemoveAt(i);
                                m_ConnectionPoint.Unadvise(curSinkHelper.m_dwCookie);
                                // The final removal across all events triggers release here,
                                // whichever event's remove_ performs it.
                                if (l <= 1)
                                {
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                    m_ConnectionPoint = null;
                                    m_aEventSinkHelpers = null;
                                }
                                break;
                            }
                            i = i + 1;
                        } while (i < l);
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        /// <summary>
        /// Subscribes a handler to the request-open-record event on the shared connection point,
        /// creating it first if needed.
        /// </summary>
        public void add_RequestOpenRecordEvent(__clsWOPlugin_RequestOpenRecordEventEventHandler NewDelegate)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint == null)
                    Init();
                __clsWOPlugin_SinkHelper NewSinkHelper = new __clsWOPlugin_SinkHelper();
                System.Int32 pdwCookie = 0;
                m_ConnectionPoint.Advise(NewSinkHelper, out pdwCookie);
                NewSinkHelper.m_dwCookie = pdwCookie;
                NewSinkHelper.m_RequestOpenRecordEventDelegate = NewDelegate;
                // Stored with its cookie so a later remove_RequestOpenRecordEvent can undo this
                // exact Advise.
                m_aEventSinkHelpers.Add(NewSinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Detaches the first request-open-record helper holding OldDelegate. Scanning is linear in
        /// the total number of helpers across all events.
        /// </summary>
        public void remove_RequestOpenRecordEvent(__clsWOPlugin_RequestOpenRecordEventEventHandler OldDelegate)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_aEventSinkHelpers != null)
                {
                    System.Int32 l = m_aEventSinkHelpers.Count;
                    System.Int32 i = 0;
                    if (0 < l)
                        do
                        {
                            __clsWOPlugin_SinkHelper curSinkHelper = (__clsWOPlugin_SinkHelper)m_aEventSinkHelpers[i];
                            // Helpers for other events fail the null test and cost only that
                            // check.
                            if ((curSinkHelper.m_RequestOpenRecordEventDelegate != null) && (curSinkHelper.m_RequestOpenRecordEventDelegate.Equals(OldDelegate)))
                            {
                                m_aEventSinkHelpers.RemoveAt(i);
                                m_ConnectionPoint.Unadvise(curSinkHelper.m_dwCookie);
                                if (l <= 1)
                                {
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                    m_ConnectionPoint = null;
                                    // Cleared together with the connection point, so the next add_
                                    // builds a fresh list in Init.
                                    m_aEventSinkHelpers = null;
                                }
                                break;
                            }
                            i = i + 1;
                        } while (i < l);
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        /// <summary>
        /// Subscribes a handler to the set-configuration event, one helper and one cookie per call.
        /// </summary>
        public void add_SetConfigurationEvent(__clsWOPlugin_SetConfigurationEventEventHandler NewDelegate)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint == null)
                    Init();
                __clsWOPlugin_SinkHelper NewSinkHelper = new __clsWOPlugin_SinkHelper();
                System.Int32 pdwCookie = 0;
                // Passes the helper as the sink object. The COM source can call it from this point
                // until it is unadvised.
                m_ConnectionPoint.Advise(NewSinkHelper, out pdwCookie);
                NewSinkHelper.m_dwCookie = pdwCookie;
                NewSinkHelper.m_SetConfigurationEventDelegate = NewDelegate;
                m_aEventSinkHelpers.Add(NewSinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Detaches the first set-configuration helper holding OldDelegate; later duplicates stay
        /// subscribed until removed by further calls.
        /// </summary>
        public void remove_SetConfigurationEvent(__clsWOPlugin_SetConfigurationEventEventHandler OldDelegate)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_aEventSinkHelpers != null)
                {
                    System.Int32 l = m_aEventSinkHelpers.Count;
                    System.Int32 i = 0;
                    if (0 < l)
                        do
                        {
                            __clsWOPlugin_SinkHelper curSinkHelper = (__clsWOPlugin_SinkHelper)m_aEventSinkHelpers[i];
                            if ((curSinkHelper.m_SetConfigurationEventDelegate != null) && (curSinkHelper.m_SetConfigurationEventDelegate.Equals(OldDelegate)))
                            {
                                m_aEventSinkHelpers.RemoveAt(i);
                                m_ConnectionPoint.Unadvise(curSinkHelper.m_dwCookie);
                                // l counts all helpers before this removal, so values of 2 or more
                                // keep the connection for the remaining ones.
                                if (l <= 1)
                                {
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                    m_ConnectionPoint = null;
                                    m_aEventSinkHelpers = null;
                                }
                                break;
                            }
                            i = i + 1;
                        } while (i < l);
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        /// <summary>
        /// Subscribes a handler to the show-configuration event using the same locked, lazily
        /// connecting sequence.
        /// </summary>
        public void add_ShowConfigurationEvent(__clsWOPlugin_ShowConfigurationEventEventHandler NewDelegate)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint == null)
                    Init();
                __clsWOPlugin_SinkHelper NewSinkHelper = new __clsWOPlugin_SinkHelper();
                System.Int32 pdwCookie = 0;
                m_ConnectionPoint.Advise(NewSinkHelper, out pdwCookie);
                NewSinkHelper.m_dwCookie = pdwCookie;
                NewSinkHelper.m_ShowConfigurationEventDelegate = NewDelegate;
                // Appended last, so it is scanned last by the remove_ methods.
                m_aEventSinkHelpers.Add(NewSinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Detaches the first show-configuration helper holding OldDelegate and releases the
        /// connection point if no helpers remain.
        /// </summary>
        public void remove_ShowConfigurationEvent(__clsWOPlugin_ShowConfigurationEventEventHandler OldDelegate)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_aEventSinkHelpers != null)
                {
                    System.Int32 l = m_aEventSinkHelpers.Count;
                    System.Int32 i = 0;
                    if (0 < l)
                        do
                        {
                            __clsWOPlugin_SinkHelper curSinkHelper = (__clsWOPlugin_SinkHelper)m_aEventSinkHelpers[i];
                            if ((curSinkHelper.m_ShowConfigurationEventDelegate != null) && (curSinkHelper.m_ShowConfigurationEventDelegate.Equals(OldDelegate)))
                            {
                                m_aEventSinkHelpers.RemoveAt(i);
                                // The cookie came from the Advise in add_ShowConfigurationEvent
                                // for this same helper.
                                m_ConnectionPoint.Unadvise(curSinkHelper.m_dwCookie);
                                if (l <= 1)
                                {
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                    m_ConnectionPoint = null;
                                    m_aEventSinkHelpers = null;
                                }
                                break;
                            }
                            i = i + 1;
                        } while (i < l);
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        /// <summary>
        /// Subscribes a handler to the contact-from-plugin event. This is separate from the
        /// contact-from-WhosOn event and stored in a different helper field.
        /// </summary>
        public void add_ContactFromPluginEvent(__clsWOPlugin_ContactFromPluginEventEventHandler NewDelegate)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint == null)
                    Init();
                __clsWOPlugin_SinkHelper NewSinkHelper = new __clsWOPlugin_SinkHelper();
                System.Int32 pdwCookie = 0;
                m_ConnectionPoint.Advise(NewSinkHelper, out pdwCookie);
                NewSinkHelper.m_dwCookie = pdwCookie;
                // Matched only by remove_ContactFromPluginEvent.
                NewSinkHelper.m_ContactFromPluginEventDelegate = NewDelegate;
                m_aEventSinkHelpers.Add(NewSinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Detaches the first contact-from-plugin helper holding OldDelegate; a call before any
        /// subscription finds the list null and does nothing.
        /// </summary>
        public void remove_ContactFromPluginEvent(__clsWOPlugin_ContactFromPluginEventEventHandler OldDelegate)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_aEventSinkHelpers != null)
                {
                    System.Int32 l = m_aEventSinkHelpers.Count;
                    System.Int32 i = 0;
                    if (0 < l)
                        do
                        {
                            __clsWOPlugin_SinkHelper curSinkHelper = (__clsWOPlugin_SinkHelper)m_aEventSinkHelpers[i];
                            if ((curSinkHelper.m_ContactFromPluginEventDelegate != null) && (curSinkHelper.m_ContactFromPluginEventDelegate.Equals(OldDelegate)))
                            {
                                m_aEventSinkHelpers.RemoveAt(i);
                                m_ConnectionPoint.Unadvise(curSinkHelper.m_dwCookie);
                                if (l <= 1)
                                {
                                    // Runs at most once per connection, since the field is nulled
                                    // immediately and the list is dropped with it.
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                    m_ConnectionPoint = null;
                                    m_aEventSinkHelpers = null;
                                }
                                break;
                            }
                            i = i + 1;
                        } while (i < l);
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        /// <summary>
        /// Subscribes a handler to the plugin-ready event with its own sink helper on the shared
        /// connection point.
        /// </summary>
        public void add_PluginReadyEvent(__clsWOPlugin_PluginReadyEventEventHandler NewDelegate)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint == null)
                    Init();
                __clsWOPlugin_SinkHelper NewSinkHelper = new __clsWOPlugin_SinkHelper();
                System.Int32 pdwCookie = 0;
                // If the connection point rejects the sink, the exception leaves this method with
                // the list unchanged.
                m_ConnectionPoint.Advise(NewSinkHelper, out pdwCookie);
                NewSinkHelper.m_dwCookie = pdwCookie;
                NewSinkHelper.m_PluginReadyEventDelegate = NewDelegate;
                m_aEventSinkHelpers.Add(NewSinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Detaches the first plugin-ready helper holding OldDelegate, following the same scan as
        /// the other remove_ methods.
        /// </summary>
        public void remove_PluginReadyEvent(__clsWOPlugin_PluginReadyEventEventHandler OldDelegate)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_aEventSinkHelpers != null)
                {
                    System.Int32 l = m_aEventSinkHelpers.Count;
                    System.Int32 i = 0;
                    if (0 < l)
                        do
                        {
                            __clsWOPlugin_SinkHelper curSinkHelper = (__clsWOPlugin_SinkHelper)m_aEventSinkHelpers[i];
                            if ((curSinkHelper.m_PluginReadyEventDelegate != null) && (curSinkHelper.m_PluginReadyEventDelegate.Equals(OldDelegate)))
                            {
                                m_aEventSinkHelpers.RemoveAt(i);
                                m_ConnectionPoint.Unadvise(curSinkHelper.m_dwCookie);
                                // Example: the list holds only this helper, so l = 1 and removing
                                // it releases the point.
                                if (l <= 1)
                                {
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                    m_ConnectionPoint = null;
                                    m_aEventSinkHelpers = null;
                                }
                                break;
                            }
                            i = i + 1;
                        } while (i < l);
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        /// <summary>
        /// Subscribes a handler to the plugin-logged-in event by advising a new helper and
        /// recording its cookie.
        /// </summary>
        public void add_PluginLoggedInEvent(__clsWOPlugin_PluginLoggedInEventEventHandler NewDelegate)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint == null)
                    Init();
                __clsWOPlugin_SinkHelper NewSinkHelper = new __clsWOPlugin_SinkHelper();
                System.Int32 pdwCookie = 0;
                m_ConnectionPoint.Advise(NewSinkHelper, out pdwCookie);
                NewSinkHelper.m_dwCookie = pdwCookie;
                NewSinkHelper.m_PluginLoggedInEventDelegate = NewDelegate;
                // After this, the list grows by exactly one entry per successful call.
                m_aEventSinkHelpers.Add(NewSinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Detaches the first plugin-logged-in helper holding OldDelegate, or does nothing when
        /// none matches.
        /// </summary>
        public void remove_PluginLoggedInEvent(__clsWOPlugin_PluginLoggedInEventEventHandler OldDelegate)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_aEventSinkHelpers != null)
                {
                    System.Int32 l = m_aEventSinkHelpers.Count;
                    System.Int32 i = 0;
                    if (0 < l)
                        do
                        {
                            __clsWOPlugin_SinkHelper curSinkHelper = (__clsWOPlugin_SinkHelper)m_aEventSinkHelpers[i];
                            if ((curSinkHelper.m_PluginLoggedInEventDelegate != null) && (curSinkHelper.m_PluginLoggedInEventDelegate.Equals(OldDelegate)))
                            {
                                m_aEventSinkHelpers.RemoveAt(i);
                                // Ends only this helper's connection; other sinks on the same
                                // point stay advised.
                                m_ConnectionPoint.Unadvise(curSinkHelper.m_dwCookie);
                                if (l <= 1)
                                {
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                    m_ConnectionPoint = null;
                                    m_aEventSinkHelpers = null;
                                }
                                break;
                            }
                            i = i + 1;
                        } while (i < l);
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        /// <summary>
        /// Subscribes a handler to the plugin-search-result event under the instance monitor,
        /// connecting first if no point is held.
        /// </summary>
        public void add_PluginSearchResultEvent(__clsWOPlugin_PluginSearchResultEventEventHandler NewDelegate)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint == null)
                    Init();
                __clsWOPlugin_SinkHelper NewSinkHelper = new __clsWOPlugin_SinkHelper();
                System.Int32 pdwCookie = 0;
                m_ConnectionPoint.Advise(NewSinkHelper, out pdwCookie);
                NewSinkHelper.m_dwCookie = pdwCookie;
                NewSinkHelper.m_PluginSearchResultEventDelegate = NewDelegate;
                // Recorded with its cookie for remove_PluginSearchResultEvent.
                m_aEventSinkHelpers.Add(NewSinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Detaches the first plugin-search-result helper holding OldDelegate.
        /// </summary>
        public void remove_PluginSearchResultEvent(__clsWOPlugin_PluginSearchResultEventEventHandler OldDelegate)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_aEventSinkHelpers != null)
                {
                    System.Int32 l = m_aEventSinkHelpers.Count;
                    System.Int32 i = 0;
                    if (0 < l)
                        do
                        {
                            __clsWOPlugin_SinkHelper curSinkHelper = (__clsWOPlugin_SinkHelper)m_aEventSinkHelpers[i];
                            if ((curSinkHelper.m_PluginSearchResultEventDelegate != null) && (curSinkHelper.m_PluginSearchResultEventDelegate.Equals(OldDelegate)))
                            {
                                m_aEventSinkHelpers.RemoveAt(i);
                                m_ConnectionPoint.Unadvise(curSinkHelper.m_dwCookie);
                                // A second handler for this or any other event keeps l at 2 or
                                // more here, and the point stays connected.
                                if (l <= 1)
                                {
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                    m_ConnectionPoint = null;
                                    m_aEventSinkHelpers = null;
                                }
                                break;
                            }
                            i = i + 1;
                        } while (i < l);
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        /// <summary>
        /// Subscribes a handler to the plugin-error event with a dedicated helper and cookie.
        /// </summary>
        public void add_PluginErrorEvent(__clsWOPlugin_PluginErrorEventEventHandler NewDelegate)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint == null)
                    Init();
                __clsWOPlugin_SinkHelper NewSinkHelper = new __clsWOPlugin_SinkHelper();
                System.Int32 pdwCookie = 0;
                m_ConnectionPoint.Advise(NewSinkHelper, out pdwCookie);
                NewSinkHelper.m_dwCookie = pdwCookie;
                NewSinkHelper.m_PluginErrorEventDelegate = NewDelegate;
                // Appended after a successful Advise, so the list never holds a helper without a
                // cookie.
                m_aEventSinkHelpers.Add(NewSinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Detaches the first plugin-error helper holding OldDelegate and tears down the connection
        /// if it was the last helper.
        /// </summary>
        public void remove_PluginErrorEvent(__clsWOPlugin_PluginErrorEventEventHandler OldDelegate)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_aEventSinkHelpers != null)
                {
                    System.Int32 l = m_aEventSinkHelpers.Count;
                    System.Int32 i = 0;
                    if (0 < l)
                        do
                        {
                            __clsWOPlugin_SinkHelper curSinkHelper = (__clsWOPlugin_SinkHelper)m_aEventSinkHelpers[i];
                            if ((curSinkHelper.m_PluginErrorEventDelegate != null) && (curSinkHelper.m_PluginErrorEventDelegate.Equals(OldDelegate)))
                            {
                                m_aEventSinkHelpers.RemoveAt(i);
                                // Uses the stored cookie; the helper object itself is not passed
                                // back to the connection point.
                                m_ConnectionPoint.Unadvise(curSinkHelper.m_dwCookie);
                                if (l <= 1)
                                {
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                    m_ConnectionPoint = null;
                                    m_aEventSinkHelpers = null;
                                }
                                break;
                            }
                            i = i + 1;
                        } while (i < l);
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        /// <summary>
        /// Subscribes a handler to the plugin-callback-change event, using a field separate from
        /// the callback-change event's.
        /// </summary>
        public void add_PluginCallbackChangeEvent(__clsWOPlugin_PluginCallbackChangeEventEventHandler NewDelegate)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint == null)
                    Init();
                __clsWOPlugin_SinkHelper NewSinkHelper = new __clsWOPlugin_SinkHelper();
                System.Int32 pdwCookie = 0;
                m_ConnectionPoint.Advise(NewSinkHelper, out pdwCookie);
                NewSinkHelper.m_dwCookie = pdwCookie;
                NewSinkHelper.m_PluginCallbackChangeEventDelegate = NewDelegate;
                // Matched only by remove_PluginCallbackChangeEvent.
                m_aEventSinkHelpers.Add(NewSinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Detaches the first plugin-callback-change helper holding OldDelegate.
        /// </summary>
        public void remove_PluginCallbackChangeEvent(__clsWOPlugin_PluginCallbackChangeEventEventHandler OldDelegate)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_aEventSinkHelpers != null)
                {
                    System.Int32 l = m_aEventSinkHelpers.Count;
                    System.Int32 i = 0;
                    if (0 < l)
                        do
                        {
                            __clsWOPlugin_SinkHelper curSinkHelper = (__clsWOPlugin_SinkHelper)m_aEventSinkHelpers[i];
                            if ((curSinkHelper.m_PluginCallbackChangeEventDelegate != null) && (curSinkHelper.m_PluginCallbackChangeEventDelegate.Equals(OldDelegate)))
                            {
                                m_aEventSinkHelpers.RemoveAt(i);
                                m_ConnectionPoint.Unadvise(curSinkHelper.m_dwCookie);
                                // As in every remove_, this compares the pre-removal count, so
                                // release happens only when the list has just emptied.
                                if (l <= 1)
                                {
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                    m_ConnectionPoint = null;
                                    m_aEventSinkHelpers = null;
                                }
                                break;
                            }
                            i = i + 1;
                        } while (i < l);
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        /// <summary>
        /// Subscribes a handler to the plugin-configuration-change event through the same lazily
        /// connecting, locked sequence.
        /// </summary>
        public void add_PluginConfigurationChangeEvent(__clsWOPlugin_PluginConfigurationChangeEventEventHandler NewDelegate)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint == null)
                    Init();
                __clsWOPlugin_SinkHelper NewSinkHelper = new __clsWOPlugin_SinkHelper();
                System.Int32 pdwCookie = 0;
                m_ConnectionPoint.Advise(NewSinkHelper, out pdwCookie);
                NewSinkHelper.m_dwCookie = pdwCookie;
                NewSinkHelper.m_PluginConfigurationChangeEventDelegate = NewDelegate;
                // The helper now counts toward l in every remove_ method until it is removed.
                m_aEventSinkHelpers.Add(NewSinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Detaches the first plugin-configuration-change helper holding OldDelegate.
        /// </summary>
        public void remove_PluginConfigurationChangeEvent(__clsWOPlugin_PluginConfigurationChangeEventEventHandler OldDelegate)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_aEventSinkHelpers != null)
                {
                    System.Int32 l = m_aEventSinkHelpers.Count;
                    System.Int32 i = 0;
                    if (0 < l)
                        do
                        {
                            __clsWOPlugin_SinkHelper curSinkHelper = (__clsWOPlugin_SinkHelper)m_aEventSinkHelpers[i];
                            if ((curSinkHelper.m_PluginConfigurationChangeEventDelegate != null) && (curSinkHelper.m_PluginConfigurationChangeEventDelegate.Equals(OldDelegate)))
                            {
                                m_aEventSinkHelpers.RemoveAt(i);
                                m_ConnectionPoint.Unadvise(curSinkHelper.m_dwCookie);
                                if (l <= 1)
                                {
                                    // After release, the only state kept is the container from the
                                    // constructor, which Init uses to reconnect.
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                    m_ConnectionPoint = null;
                                    m_aEventSinkHelpers = null;
                                }
                                break;
                            }
                            i = i + 1;
                        } while (i < l);
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        #endregion
        #endregion
        #region Constructor and Destructor

        /// <summary>
        /// Stores the event source as an IConnectionPointContainer and makes no COM call;
        /// connecting waits for the first add_. The cast throws InvalidCastException if the object
        /// does not support that interface.
        /// </summary>
        public __clsWOPlugin_EventProvider(System.Object ConnectionPointContainer)
        {
            m_ConnectionPointContainer = (System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)ConnectionPointContainer;
        }
        /// <summary>
        /// Runs the class's Finalize method directly, then calls GC.SuppressFinalize so the runtime
        /// does not run the finalizer again when it collects this object.
        /// </summary>
        public void Dispose()
        {
            Finalize();
            System.GC.SuppressFinalize(this);
        }

        #endregion
        #region Fields

        /// <summary>
        /// The event source given to the constructor, which Init reads each time it connects. The
        /// remove_ methods never clear it.
        /// </summary>
        private System.Runtime.InteropServices.ComTypes.IConnectionPointContainer m_ConnectionPointContainer = null;
        /// <summary>
        /// Sink helpers in subscription order, each holding one delegate and its cookie. It is null
        /// before the first add_ and after the last remove_.
        /// </summary>
        private System.Collections.ArrayList m_aEventSinkHelpers = null;
        /// <summary>
        /// The connection point every sink is advised on. A null value means not connected, which
        /// the add_ methods use as the signal to run Init.
        /// </summary>
        private System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint = null;

        #endregion
    }
}
