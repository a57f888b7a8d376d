/*
 * Checks the event providers against EventSource. Raised events must reach the added handlers, and
 * ref values the handlers set must come back to the raiser. An event with no handler must leave
 * those values as passed, and Unadvise must happen only when a provider's last handler is gone.
 * xUnit creates a new instance per test, so each test gets its own engine with no sinks from other
 * tests.
 */
using TatukGIS_DK;
using TatukGISDK.Example;
using Xunit;

public class EventSinkTests
{
    readonly EventSource engine = new EventSource();

    [Fact]
    public void EventsReachHandlersAndRefValuesGoBack()
    {
        var paths = new IXGIS_ShortestPathEvents_EventProvider(engine);
        var topology = new IXGIS_TopologyEvents_EventProvider(engine);
        object seen = null;
        bool? seenFirst = null;
        int busyPos = -1;
        // Each handler writes a distinct value to a ref parameter, so every return path is checked
        // separately; OnPath also sets the shared abort flag.
        paths.OnPath += (ref bool a, object b, bool c, bool d) => { seen = b; seenFirst = c; a = true; };
        paths.OnLinkCost += (ref bool a, object b, ref double c, ref double d) => { c = c + 1; d = 0.5; };
        paths.OnLinkType += (ref bool a, object b, ref int c) => c = 4;
        topology.OnBusy += (ref bool a, int b, int c, ref bool d) => { busyPos = b; d = b == c; };

        bool abort = false, stop = false;
        double cost = 2, reverse = 3;
        int type = 1;
        engine.Raise<IXGIS_ShortestPathEvents>(s => s.OnPath(ref abort, "link", true, false));
        engine.Raise<IXGIS_ShortestPathEvents>(s => s.OnLinkCost(ref abort, "link", ref cost, ref reverse));
        engine.Raise<IXGIS_ShortestPathEvents>(s => s.OnLinkType(ref abort, "link", ref type));
        engine.Raise<IXGIS_TopologyEvents>(s => s.OnBusy(ref abort, 7, 7, ref stop));

        Assert.Equal("link", seen);
        Assert.True(seenFirst);
        Assert.True(abort);
        // cost becomes 2 + 1 = 3, and reverse is replaced by 0.5.
        Assert.Equal(new[] { 3, 0.5 }, new[] { cost, reverse });
        Assert.Equal(4, type);
        Assert.Equal(7, busyPos);
        Assert.True(stop);
        // Three events were handled through one provider, yet only one sink is Advised on the
        // point.
        Assert.Single(engine.Point(typeof(IXGIS_ShortestPathEvents)).Sinks);
    }

    [Fact]
    public void WithoutAHandlerRefValuesComeBackUnchanged()
    {
        var paths = new IXGIS_ShortestPathEvents_EventProvider(engine);
        // A handler on OnPath only, so the sink exists but its other two delegates are null.
        paths.OnPath += (ref bool a, object b, bool c, bool d) => a = true;
        bool abort = false;
        double cost = 2, reverse = 3;
        int type = 1;
        engine.Raise<IXGIS_ShortestPathEvents>(s => s.OnLinkCost(ref abort, "link", ref cost, ref reverse));
        engine.Raise<IXGIS_ShortestPathEvents>(s => s.OnLinkType(ref abort, "link", ref type));
        // The raised events had no handler, so cost, reverse, type and abort keep the values
        // passed in.
        Assert.Equal(new[] { 2, 3.0 }, new[] { cost, reverse });
        Assert.Equal(1, type);
        Assert.False(abort);
    }

    [Fact]
    public void RemovingTheLastHandlerUnadvisesTheSink()
    {
        var paths = new IXGIS_ShortestPathEvents_EventProvider(engine);
        var topology = new IXGIS_TopologyEvents_EventProvider(engine);
        IXGIS_ShortestPathEvents_OnPathEventHandler onPath = (ref bool a, object b, bool c, bool d) => { };
        IXGIS_ShortestPathEvents_OnLinkTypeEventHandler onLinkType = (ref bool a, object b, ref int c) => { };
        IXGIS_TopologyEvents_OnBusyEventHandler onBusy = (ref bool a, int b, int c, ref bool d) => { };
        paths.OnPath += onPath;
        paths.OnLinkType += onLinkType;
        topology.OnBusy += onBusy;
        var sinks = engine.Point(typeof(IXGIS_ShortestPathEvents)).Sinks;

        // OnLinkType still has a handler, so the sink stays Advised.
        paths.OnPath -= onPath;
        Assert.Single(sinks);
        paths.OnLinkType -= onLinkType;
        Assert.Empty(sinks);
        // The topology provider has its own sink on the other point and is Unadvised
        // independently.
        topology.OnBusy -= onBusy;
        Assert.Empty(engine.Point(typeof(IXGIS_TopologyEvents)).Sinks);
    }
}
