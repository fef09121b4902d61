/*
 * Tests the COM event provider for the DataExchange source interface without COM itself. A fake
 * container returns itself as the connection point, records the interface id it was asked for, and
 * keeps each advised sink under a cookie. Subscribing a handler through the provider advises a
 * sink. Calling Status on that sink must then reach only the handlers still subscribed, and the
 * ref cancel flag must come back to the caller.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices.ComTypes;
using DraneMex;
using Xunit;

namespace Tools.Tests
{
    public class DraneMexTests
    {
        // The component's connection point, as COM would hand it to the event provider.
        class PuntoConnessione : IConnectionPointContainer, IConnectionPoint
        {
            /// <summary>
            /// Advised sinks, keyed by the cookie that Advise hands out; the first one gets 10.
            /// </summary>
            internal Dictionary<int, __DataExchange> Sink = new Dictionary<int, __DataExchange>();
            internal Guid Richiesto;
            /// <summary>
            /// Records the requested interface id so the test can check that the provider asked for
            /// __DataExchange.
            /// </summary>
            public void FindConnectionPoint(ref Guid riid, out IConnectionPoint ppCP) { Richiesto = riid; ppCP = this; }
            public void EnumConnectionPoints(out IEnumConnectionPoints ppEnum) { throw new NotSupportedException(); }
            public void GetConnectionInterface(out Guid pIID) { throw new NotSupportedException(); }
            public void GetConnectionPointContainer(out IConnectionPointContainer ppCPC) { ppCPC = this; }
            public void Advise(object pUnkSink, out int pdwCookie) { pdwCookie = Sink.Count + 10; Sink.Add(pdwCookie, (__DataExchange)pUnkSink); }
            public void Unadvise(int dwCookie) { Sink.Remove(dwCookie); }
            public void EnumConnections(out IEnumConnections ppEnum) { throw new NotSupportedException(); }
        }

        [Fact]
        public void StatusEventReachesSubscribersThroughTheSink()
        {
            PuntoConnessione cp = new PuntoConnessione();
            __DataExchange_Event eventi = new __DataExchange_EventProvider(cp);
            List<string> ricevuti = new List<string>();
            __DataExchange_StatusEventHandler primo = (string d, byte p, ref bool c) => { ricevuti.Add(d + p); c = true; };
            __DataExchange_StatusEventHandler secondo = (string d, byte p, ref bool c) => ricevuti.Add("2:" + d);

            eventi.Status += primo;
            eventi.Status += secondo;
            eventi.Status -= secondo;

            Assert.Equal(typeof(__DataExchange).GUID, cp.Richiesto);
            bool annulla = false;
            // After two subscriptions and one removal, exactly one sink must remain advised.
            __DataExchange sink = Assert.Single(cp.Sink.Values);
            // Only the first handler may run. It appends the text and the byte, giving Replica50,
            // and sets the cancel flag, which must come back through ref.
            sink.Status("Replica", 50, ref annulla);
            Assert.Equal(new[] { "Replica50" }, ricevuti);
            Assert.True(annulla);
        }
    }
}
