namespace libStreamstatsDB
{
    // The rest of __nssProject_EventProvider, missing from the declarations: the clean-up that its
    // Dispose calls. It unadvises every sink still attached and releases the connection point.
    internal sealed partial class __nssProject_EventProvider
    {
        public void Finalize()
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint != null)
                {
                    foreach (__nssProject_SinkHelper sink in m_aEventSinkHelpers)
                    {
                        m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                    }
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                    m_ConnectionPoint = null;
                    m_aEventSinkHelpers = null;
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
    }
}
