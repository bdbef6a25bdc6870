/*
 * Checks that the event provider built over a connection point hands each status to every added
 * StatusUpdate handler, and that removing one of two handlers stops delivery to it alone. Point
 * plays the control's side: it records the sinks the provider advises by cookie, and Send calls
 * StatusUpdate on each.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices.ComTypes;
using KPortLib;
using Xunit;

public class EventProviderTests
{
    /// <summary>
    /// A connection point that keeps its sinks by cookie and sends each status to all of them.
    /// </summary>
    private sealed class Point : IConnectionPointContainer, IConnectionPoint
    {
        public readonly Dictionary<int, _IKPortCtrlEvents> Sinks = new Dictionary<int, _IKPortCtrlEvents>();

        public void Send(string status)
        {
            foreach (_IKPortCtrlEvents sink in this.Sinks.Values) sink.StatusUpdate(status);
        }

        public void FindConnectionPoint(ref Guid riid, out IConnectionPoint ppCP)
        {
            // The provider is expected to ask for exactly this interface id; any other fails the
            // test.
            Assert.Equal(new Guid("8c81e30f-eda7-44c6-a0bf-e9ff3d765f54"), riid);
            ppCP = this;
        }

        public void Advise(object pUnkSink, out int pdwCookie)
        {
            // Cookies come from the current count, so the first Advise into an empty map gets 100.
            pdwCookie = this.Sinks.Count + 100;
            this.Sinks.Add(pdwCookie, (_IKPortCtrlEvents)pUnkSink);
        }

        /// <summary>
        /// Unadvise with a cookie that is not held fails the test.
        /// </summary>
        public void Unadvise(int dwCookie) => Assert.True(this.Sinks.Remove(dwCookie));

        public void EnumConnectionPoints(out IEnumConnectionPoints ppEnum) => throw new NotSupportedException();
        public void GetConnectionInterface(out Guid pIID) => throw new NotSupportedException();
        public void GetConnectionPointContainer(out IConnectionPointContainer ppCPC) => throw new NotSupportedException();
        public void EnumConnections(out IEnumConnections ppEnum) => throw new NotSupportedException();
    }

    [Fact]
    public void EveryHandlerGetsEachEventAndRemovingOneOfTwoKeepsTheOther()
    {
        var point = new Point();
        var provider = new _IKPortCtrlEvents_EventProvider(point);
        var first = new List<string>();
        var second = new List<string>();
        _IKPortCtrlEvents_StatusUpdateEventHandler firstHandler = first.Add;
        provider.add_StatusUpdate(firstHandler);
        provider.add_StatusUpdate(second.Add);

        point.Send("Segment 1: a");
        provider.remove_StatusUpdate(firstHandler);
        point.Send("Segment 2: b");

        Assert.Equal(new[] { "Segment 1: a" }, first);
        Assert.Equal(new[] { "Segment 1: a", "Segment 2: b" }, second);
        // One sink stays advised, so removing firstHandler must not unadvise the sink serving the
        // second handler.
        Assert.Single(point.Sinks);
    }
}
