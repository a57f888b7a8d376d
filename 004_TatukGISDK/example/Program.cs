/*
 * Implements the engine side of the connection-point protocol and drives the event providers
 * through it. EventSource builds one ConnectionPoint per event interface, keyed by the interface
 * GUID. Each provider asks for its point by that GUID and Advises a sink when its first handler is
 * added. Raise hands every Advised sink, cast to the event interface, to a lambda supplied by the
 * caller, so ref arguments that handlers write come back to the caller. Main subscribes handlers,
 * raises each event once and prints the values the handlers changed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices.ComTypes;
using TatukGIS_DK;

namespace TatukGISDK.Example
{
  /// <summary>
  /// The engine's part: an event source whose connection points keep the Advised sinks and
  /// call them.
  /// </summary>
  public class EventSource : IConnectionPointContainer
  {
    /// <summary>
    /// Keyed by interface GUID, the same key FindConnectionPoint receives from the providers, which
    /// read it from the GuidAttribute through Type.GUID.
    /// </summary>
    readonly Dictionary<Guid, ConnectionPoint> points = new Dictionary<Guid, ConnectionPoint>();

    public EventSource()
    {
      // Only these two event interfaces get a point; FindConnectionPoint for any other IID throws
      // KeyNotFoundException from the dictionary indexer.
      foreach (var events in new[] { typeof(IXGIS_ShortestPathEvents), typeof(IXGIS_TopologyEvents) })
        points[events.GUID] = new ConnectionPoint(this, events.GUID);
    }

    public ConnectionPoint Point(Type events) { return points[events.GUID]; }

    public void Raise<T>(Action<T> call)
    {
      // ToList copies the sinks first, so a handler that Advises or Unadvises during the call can
      // change the dictionary without breaking this loop; the cast to T throws if a sink does not
      // implement the event interface.
      foreach (var sink in Point(typeof(T)).Sinks.Values.ToList())
        call((T)sink);
    }

    public void FindConnectionPoint(ref Guid riid, out IConnectionPoint ppCP)
    {
      ppCP = points[riid];
    }

    public void EnumConnectionPoints(out IEnumConnectionPoints ppEnum) { throw new NotImplementedException(); }
  }

  public class ConnectionPoint : IConnectionPoint
  {
    /// <summary>
    /// Maps cookie to sink; cookies come from next, start at 1 and are not reused, so Unadvise with
    /// a stale or unknown cookie removes nothing.
    /// </summary>
    public readonly Dictionary<int, object> Sinks = new Dictionary<int, object>();
    public readonly Guid Iid;
    readonly EventSource source;
    int next = 1;

    public ConnectionPoint(EventSource source, Guid iid) { this.source = source; Iid = iid; }

    public void Advise(object pUnkSink, out int pdwCookie) { pdwCookie = next++; Sinks.Add(pdwCookie, pUnkSink); }
    public void Unadvise(int dwCookie) { Sinks.Remove(dwCookie); }
    public void GetConnectionInterface(out Guid pIID) { pIID = Iid; }
    public void GetConnectionPointContainer(out IConnectionPointContainer ppCPC) { ppCPC = source; }
    public void EnumConnections(out IEnumConnections ppEnum) { throw new NotImplementedException(); }
  }

  static class Program
  {
    static void Main()
    {
      var engine = new EventSource();
      var paths = new IXGIS_ShortestPathEvents_EventProvider(engine);
      var topology = new IXGIS_TopologyEvents_EventProvider(engine);
      // With cost 10 and reverse cost 12 raised below, this handler turns them into 20 and -1.
      paths.OnLinkCost += (ref bool abort, object link, ref double cost, ref double reverseCost) =>
      {
        cost = cost * 2;
        reverseCost = -1;
      };
      paths.OnLinkType += (ref bool abort, object link, ref int type) => type = 3;
      paths.OnPath += (ref bool abort, object shape, bool first, bool last) => Console.WriteLine("OnPath " + shape + " " + first + " " + last);
      // Sets stop once pos reaches half of end: with end 100 it stays false at 0 and 25 and turns
      // true at 50.
      topology.OnBusy += (ref bool abort, int pos, int end, ref bool stop) => stop = pos >= end / 2;

      // The Raise lambdas capture these locals, so ref passes the captured variables and the
      // handlers' writes are visible after each Raise returns.
      bool a = false, d = false;
      double c = 10, r = 12;
      int t = 1;
      engine.Raise<IXGIS_ShortestPathEvents>(s => s.OnLinkCost(ref a, "link 7", ref c, ref r));
      Console.WriteLine("OnLinkCost link 7: cost " + c + ", reverse cost " + r);
      engine.Raise<IXGIS_ShortestPathEvents>(s => s.OnLinkType(ref a, "link 7", ref t));
      Console.WriteLine("OnLinkType link 7: type " + t);
      engine.Raise<IXGIS_ShortestPathEvents>(s => s.OnPath(ref a, "link 7", true, false));
      // The loop ends after the pass at pos 50, because d is already true at the next test, so 75
      // and 100 are never raised.
      for (int pos = 0; pos <= 100 && !d; pos += 25)
      {
        engine.Raise<IXGIS_TopologyEvents>(s => s.OnBusy(ref a, pos, 100, ref d));
        Console.WriteLine("OnBusy " + pos + " of 100: abort " + d);
      }
    }
  }
}
