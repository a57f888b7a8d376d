/*
 * Receives shortest-path and topology callbacks through two event-sink classes, each forwarding a
 * callback to its matching delegate field when one is set. Parameters passed by ref go straight
 * through, so values a handler writes reach the caller.
 */
namespace TatukGIS_DK
{
  using System.Runtime.InteropServices;
  using System.Runtime.InteropServices.ComTypes;
  using System.Security;
  using System.Security.Permissions;
  
  
  [ClassInterface(ClassInterfaceType.None)]
  [TypeLibType(TypeLibTypeFlags.FHidden)]
  public sealed partial class IXGIS_ShortestPathEvents_SinkHelper : TatukGIS_DK.IXGIS_ShortestPathEvents
  {
    
    public void OnPath(ref bool a, object b, bool c, bool d)
    {
      // With no delegate assigned, the callback returns at once and every ref argument keeps the
      // value it arrived with.
      if ((m_OnPathDelegate != null))
      {
        m_OnPathDelegate(ref a, b, c, d);
      }
    }
    
    public void OnLinkCost(ref bool a, object b, ref double c, ref double d)
    {
      if ((m_OnLinkCostDelegate != null))
      {
        m_OnLinkCostDelegate(ref a, b, ref c, ref d);
      }
    }
    
    public void OnLinkType(ref bool a, object b, ref int c)
    {
      if ((m_OnLinkTypeDelegate != null))
      {
        m_OnLinkTypeDelegate(ref a, b, ref c);
      }
    }
    
    /// <summary>
    /// Starts with a zero cookie and no delegates, so each callback does nothing until a delegate
    /// is assigned.
    /// </summary>
    internal IXGIS_ShortestPathEvents_SinkHelper()
    {
      this.m_dwCookie = 0;
      this.m_OnPathDelegate = null;
      this.m_OnLinkCostDelegate = null;
      this.m_OnLinkTypeDelegate = null;
    }
  }
  
  [ClassInterface(ClassInterfaceType.None)]
  [TypeLibType(TypeLibTypeFlags.FHidden)]
  public sealed partial class IXGIS_TopologyEvents_SinkHelper : TatukGIS_DK.IXGIS_TopologyEvents
  {
    
    public void OnBusy(ref bool a, int b, int c, ref bool d)
    {
      if ((m_OnBusyDelegate != null))
      {
        m_OnBusyDelegate(ref a, b, c, ref d);
      }
    }
    
    /// <summary>
    /// Same starting state as the shortest-path sink: zero cookie, no handler.
    /// </summary>
    internal IXGIS_TopologyEvents_SinkHelper()
    {
      this.m_dwCookie = 0;
      this.m_OnBusyDelegate = null;
    }
  }
}
