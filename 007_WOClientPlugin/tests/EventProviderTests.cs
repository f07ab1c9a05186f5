/*
 * Checks the event provider against a fake connection point. The test builds the provider by
 * reflection over that fake, adds handlers, and calls the sinks the provider advised to see which
 * handlers run. It then checks that a removal takes off one matching sink and that Dispose
 * unadvises every sink that is left.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices.ComTypes;
using Xunit;

namespace WOClientPlugin.Tests
{
    public class EventProviderTests
    {
        /// <summary>A connection-point container with one connection point that keeps its sinks by cookie.</summary>
        private sealed class Source : IConnectionPointContainer, IConnectionPoint
        {
            /// <summary>
            /// Sinks are kept by cookie. Dictionary.Add throws on a repeated cookie, so a duplicate
            /// would fail the test.
            /// </summary>
            public readonly Dictionary<int, __clsWOPlugin> Sinks = new Dictionary<int, __clsWOPlugin>();
            /// <summary>
            /// Records each IID the provider asks for, in order, so the test can count its lookups.
            /// </summary>
            public readonly List<Guid> Asked = new List<Guid>();
            /// <summary>
            /// Cookies start at 1 and rise by one with each Advise, so the test's three adds get
            /// cookies 1, 2 and 3.
            /// </summary>
            private int NextCookie = 1;
            public void FindConnectionPoint(ref Guid riid, out IConnectionPoint ppCP) { Asked.Add(riid); ppCP = this; }
            public void Advise(object pUnkSink, out int pdwCookie) { pdwCookie = NextCookie++; Sinks.Add(pdwCookie, (__clsWOPlugin)pUnkSink); }
            public void Unadvise(int dwCookie) { Sinks.Remove(dwCookie); }
            /// <summary>
            /// Copies the sinks before calling them, so a handler that changes the connections
            /// cannot break the enumeration.
            /// </summary>
            public void Disconnected() { foreach (var s in new List<__clsWOPlugin>(Sinks.Values)) s.DisconnectedEvent(); }
            public void EnumConnectionPoints(out IEnumConnectionPoints ppEnum) { throw new NotImplementedException(); }
            public void GetConnectionInterface(out Guid pIID) { throw new NotImplementedException(); }
            public void GetConnectionPointContainer(out IConnectionPointContainer ppCPC) { throw new NotImplementedException(); }
            public void EnumConnections(out IEnumConnections ppEnum) { throw new NotImplementedException(); }
        }

        [Fact]
        public void EachHandlerGetsItsOwnSinkAndRemoveTakesOneSinkOfItsEvent()
        {
            var source = new Source();
            var providerType = typeof(__clsWOPlugin_Event).Assembly.GetType("WOClientPlugin.__clsWOPlugin_EventProvider");
            // The provider type is internal, so it is found by name and built with the fake as its
            // one constructor argument.
            var provider = (__clsWOPlugin_Event)Activator.CreateInstance(providerType, source);
            int disconnects = 0;
            __clsWOPlugin_DisconnectedEventEventHandler onDisconnect = () => disconnects++;
            var contact = new tpVisitorContact { CRMType = "case" };
            var chat = new tpChatSession();
            provider.Disconnected += onDisconnect;
            // The same handler added a second time gets its own sink, with cookie 2.
            provider.Disconnected += onDisconnect;
            provider.ChatChange += (ref tpVisitorContact v, ref tpChatSession c) => v.CRMType = "incident";

            // One lookup of the source interface's IID, one sink per handler, each event's handler on its own sink.
            Assert.Equal(new[] { typeof(__clsWOPlugin).GUID }, source.Asked);
            Assert.Equal(3, source.Sinks.Count);
            source.Disconnected();
            // Both Disconnected sinks run the handler, and the ChatChange sink does not, so the
            // count is 2.
            Assert.Equal(2, disconnects);
            foreach (var s in source.Sinks.Values) s.ChatChangeEvent(ref contact, ref chat);
            Assert.Equal("incident", contact.CRMType);

            // A handler added twice needs two removals; a handler never added removes nothing.
            provider.Disconnected -= onDisconnect;
            provider.Disconnected -= () => disconnects++;
            // The sink with cookie 1 is gone, cookie 2 still carries onDisconnect, and the new
            // lambda matched nothing.
            Assert.Equal(new[] { 2, 3 }, source.Sinks.Keys);
            source.Disconnected();
            // Only cookie 2's handler runs now, which takes the count from 2 to 3.
            Assert.Equal(3, disconnects);

            // Dispose unadvises every sink still attached.
            ((IDisposable)provider).Dispose();
            Assert.Empty(source.Sinks);
        }
    }
}
