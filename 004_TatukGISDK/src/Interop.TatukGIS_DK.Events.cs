/*
 * Declares the two IDispatch event interfaces, one delegate per event method, and the providers
 * that turn .NET event subscriptions into connection-point sinks. A provider keeps the container
 * it was built with. The first handler added finds the point for the interface GUID, creates a
 * sink helper holding the handler delegates, and Advises it, storing the returned cookie in the
 * helper. Removing handlers clears the delegate fields; once none is left the sink is Unadvised
 * with that cookie and dropped, so a later add Advises a new one. Adds and removes on one provider
 * run under lock(this).
 */
namespace TatukGIS_DK
{
  using System;
  using System.Runtime.InteropServices;
  using System.Runtime.InteropServices.ComTypes;

  /// <summary>
  /// Type.GUID returns this value, and both the providers and EventSource use it as the
  /// connection-point key, so changing it here changes both sides together.
  /// </summary>
  [Guid("6D1E6A41-3C0B-4F52-9A57-2B8E1C4D7A10")]
  [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
  public interface IXGIS_ShortestPathEvents
  {
    void OnPath(ref bool a, object b, bool c, bool d);
    void OnLinkCost(ref bool a, object b, ref double c, ref double d);
    void OnLinkType(ref bool a, object b, ref int c);
  }

  [Guid("6D1E6A42-3C0B-4F52-9A57-2B8E1C4D7A10")]
  [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
  public interface IXGIS_TopologyEvents
  {
    void OnBusy(ref bool a, int b, int c, ref bool d);
  }

  /// <summary>
  /// Each delegate copies the signature of one interface method, ref parameters included, so a
  /// handler can set values the raiser reads back.
  /// </summary>
  public delegate void IXGIS_ShortestPathEvents_OnPathEventHandler(ref bool a, object b, bool c, bool d);
  public delegate void IXGIS_ShortestPathEvents_OnLinkCostEventHandler(ref bool a, object b, ref double c, ref double d);
  public delegate void IXGIS_ShortestPathEvents_OnLinkTypeEventHandler(ref bool a, object b, ref int c);
  public delegate void IXGIS_TopologyEvents_OnBusyEventHandler(ref bool a, int b, int c, ref bool d);

  public sealed partial class IXGIS_ShortestPathEvents_SinkHelper
  {
    /// <summary>
    /// Set by Advise through its out parameter and handed back to Unadvise; it has meaning only
    /// while the helper is Advised.
    /// </summary>
    public int m_dwCookie;
    /// <summary>
    /// Null while the event has no handler; the provider combines handlers into it with += and -=.
    /// </summary>
    public IXGIS_ShortestPathEvents_OnPathEventHandler m_OnPathDelegate;
    public IXGIS_ShortestPathEvents_OnLinkCostEventHandler m_OnLinkCostDelegate;
    public IXGIS_ShortestPathEvents_OnLinkTypeEventHandler m_OnLinkTypeDelegate;
  }

  public sealed partial class IXGIS_TopologyEvents_SinkHelper
  {
    public int m_dwCookie;
    public IXGIS_TopologyEvents_OnBusyEventHandler m_OnBusyDelegate;
  }

  public interface IXGIS_ShortestPathEvents_Event
  {
    event IXGIS_ShortestPathEvents_OnPathEventHandler OnPath;
    event IXGIS_ShortestPathEvents_OnLinkCostEventHandler OnLinkCost;
    event IXGIS_ShortestPathEvents_OnLinkTypeEventHandler OnLinkType;
  }

  public interface IXGIS_TopologyEvents_Event
  {
    event IXGIS_TopologyEvents_OnBusyEventHandler OnBusy;
  }

  /// <summary>
  /// Subscribes handlers to an event source: the first handler Advises a sink on the source's
  /// connection point, and the sink is Unadvised once its last handler is removed.
  /// </summary>
  public sealed class IXGIS_ShortestPathEvents_EventProvider : IXGIS_ShortestPathEvents_Event
  {
    /// <summary>
    /// Set once in the constructor; m_ConnectionPoint and m_Sink stay null until the first handler
    /// is added.
    /// </summary>
    private readonly IConnectionPointContainer m_ConnectionPointContainer;
    private IConnectionPoint m_ConnectionPoint;
    private IXGIS_ShortestPathEvents_SinkHelper m_Sink;

    public IXGIS_ShortestPathEvents_EventProvider(IConnectionPointContainer source)
    {
      m_ConnectionPointContainer = source;
    }

    /// <summary>
    /// Called only under lock(this). The first call finds the point for the interface GUID and
    /// Advises a new helper; later calls return that helper, so one sink and one cookie serve all
    /// three events.
    /// </summary>
    private IXGIS_ShortestPathEvents_SinkHelper Advised()
    {
      if (m_Sink == null)
      {
        Guid iid = typeof(IXGIS_ShortestPathEvents).GUID;
        m_ConnectionPointContainer.FindConnectionPoint(ref iid, out m_ConnectionPoint);
        m_Sink = new IXGIS_ShortestPathEvents_SinkHelper();
        m_ConnectionPoint.Advise(m_Sink, out m_Sink.m_dwCookie);
      }
      return m_Sink;
    }

    /// <summary>
    /// Runs after each remove; the sink stays Advised while any of the three delegates is set, so
    /// removing OnPath's last handler keeps it if OnLinkType still has one.
    /// </summary>
    private void UnadviseWhenUnused()
    {
      if (m_Sink != null && m_Sink.m_OnPathDelegate == null && m_Sink.m_OnLinkCostDelegate == null && m_Sink.m_OnLinkTypeDelegate == null)
      {
        m_ConnectionPoint.Unadvise(m_Sink.m_dwCookie);
        m_Sink = null;
      }
    }

    public event IXGIS_ShortestPathEvents_OnPathEventHandler OnPath
    {
      add { lock (this) Advised().m_OnPathDelegate += value; }
      // Without a sink nothing was ever added, so there is nothing to remove; -= with a handler
      // that is not in the list leaves the delegate unchanged and the sink stays.
      remove { lock (this) if (m_Sink != null) { m_Sink.m_OnPathDelegate -= value; UnadviseWhenUnused(); } }
    }

    public event IXGIS_ShortestPathEvents_OnLinkCostEventHandler OnLinkCost
    {
      add { lock (this) Advised().m_OnLinkCostDelegate += value; }
      remove { lock (this) if (m_Sink != null) { m_Sink.m_OnLinkCostDelegate -= value; UnadviseWhenUnused(); } }
    }

    public event IXGIS_ShortestPathEvents_OnLinkTypeEventHandler OnLinkType
    {
      add { lock (this) Advised().m_OnLinkTypeDelegate += value; }
      remove { lock (this) if (m_Sink != null) { m_Sink.m_OnLinkTypeDelegate -= value; UnadviseWhenUnused(); } }
    }
  }

  /// <summary>
  /// The same for the topology events.
  /// </summary>
  public sealed class IXGIS_TopologyEvents_EventProvider : IXGIS_TopologyEvents_Event
  {
    private readonly IConnectionPointContainer m_ConnectionPointContainer;
    private IConnectionPoint m_ConnectionPoint;
    private IXGIS_TopologyEvents_SinkHelper m_Sink;

    public IXGIS_TopologyEvents_EventProvider(IConnectionPointContainer source)
    {
      m_ConnectionPointContainer = source;
    }

    /// <summary>
    /// With a single event there is no shared check: the sink is Unadvised as soon as OnBusy's
    /// delegate becomes null.
    /// </summary>
    public event IXGIS_TopologyEvents_OnBusyEventHandler OnBusy
    {
      add
      {
        lock (this)
        {
          if (m_Sink == null)
          {
            Guid iid = typeof(IXGIS_TopologyEvents).GUID;
            m_ConnectionPointContainer.FindConnectionPoint(ref iid, out m_ConnectionPoint);
            m_Sink = new IXGIS_TopologyEvents_SinkHelper();
            m_ConnectionPoint.Advise(m_Sink, out m_Sink.m_dwCookie);
          }
          m_Sink.m_OnBusyDelegate += value;
        }
      }
      remove
      {
        lock (this)
        {
          if (m_Sink == null) return;
          m_Sink.m_OnBusyDelegate -= value;
          // Delegate subtraction yields null when the last handler goes; once the sink is dropped,
          // the next add Advises a new one with a new cookie.
          if (m_Sink.m_OnBusyDelegate == null)
          {
            m_ConnectionPoint.Unadvise(m_Sink.m_dwCookie);
            m_Sink = null;
          }
        }
      }
    }
  }
}
