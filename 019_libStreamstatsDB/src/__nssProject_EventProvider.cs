/*
 * Bridges COM connection-point events to .NET delegates for the Edited event. The provider wraps
 * an object cast to IConnectionPointContainer and finds its connection point only when the first
 * handler is added. Each added handler gets its own sink helper, which is advised on the
 * connection point, and the returned cookie is recorded with it. Removal detaches the first helper
 * whose delegate equals the given handler. When no helpers remain, it releases the connection
 * point and clears the state, so the next add initialises again. Add and remove both lock on the
 * instance.
 */
namespace libStreamstatsDB
{
    internal sealed partial class __nssProject_EventProvider : __nssProject_Event, System.IDisposable
    {
        private System.Runtime.InteropServices.ComTypes.IConnectionPointContainer m_ConnectionPointContainer;
        /// <summary>
        /// Holds one sink helper per subscription, each carrying its cookie and delegate; it is
        /// null before the first add and again after the last removal.
        /// </summary>
        private System.Collections.ArrayList m_aEventSinkHelpers;
        /// <summary>
        /// A null value marks the provider as uninitialised, and add_Edited uses it to decide
        /// whether to call Init.
        /// </summary>
        private System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint;

        private void Init()
        {
            System.Runtime.InteropServices.ComTypes.IConnectionPoint connectionPoint = null;
            // Identifies the outgoing event interface that FindConnectionPoint looks up.
            System.Guid guid = new System.Guid((new byte[] { 225, 146, 205, 254, 27, 183, 71, 65, 182, 10, 167, 40, 249, 45, 154, 92 }));
            m_ConnectionPointContainer.FindConnectionPoint(ref guid, out connectionPoint);
            m_ConnectionPoint = (System.Runtime.InteropServices.ComTypes.IConnectionPoint) connectionPoint;
            m_aEventSinkHelpers = new System.Collections.ArrayList();
        } // Init()

        public void add_Edited(__nssProject_EditedEventHandler __nssProject_EditedEventHandler1)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint == null)
                {
                    Init();
                }
                __nssProject_SinkHelper __nssProject_SinkHelper1 = new __nssProject_SinkHelper();
                int num = 0;
                // Advise returns a cookie for this sink, which is kept so that Unadvise can later
                // detach exactly this helper.
                m_ConnectionPoint.Advise(__nssProject_SinkHelper1, out num);
                __nssProject_SinkHelper1.m_dwCookie = num;
                __nssProject_SinkHelper1.m_EditedDelegate = __nssProject_EditedEventHandler1;
                m_aEventSinkHelpers.Add(__nssProject_SinkHelper1);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        } // add_Edited()

        public void remove_Edited(__nssProject_EditedEventHandler __nssProject_EditedEventHandler1)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_aEventSinkHelpers != null)
                {
                    int num = m_aEventSinkHelpers.Count;
                    // The count is read once before the loop; this is sound because the loop
                    // breaks right after RemoveAt.
                    for (int num2=0; 0<num && num2<num; num2++)
                    {
                        __nssProject_SinkHelper __nssProject_SinkHelper1 = (__nssProject_SinkHelper) (m_aEventSinkHelpers[num2]);
                        if (__nssProject_SinkHelper1.m_EditedDelegate != null && __nssProject_EditedEventHandler1.Equals(__nssProject_SinkHelper1.m_EditedDelegate))
                        {
                            m_aEventSinkHelpers.RemoveAt(num2);
                            m_ConnectionPoint.Unadvise(__nssProject_SinkHelper1.m_dwCookie);
                            // Other subscribers are still attached, so the connection point is
                            // kept.
                            if (num > 1)
                            {
                                break;
                            }
                            // The last subscriber is gone, so the connection point is released and
                            // both fields are nulled, which makes the next add call Init.
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                            m_ConnectionPoint = null;
                            m_aEventSinkHelpers = null;
                            break;
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        } // remove_Edited()

        public __nssProject_EventProvider(object container)
        {
            // The explicit cast throws InvalidCastException if the object does not implement
            // IConnectionPointContainer.
            m_ConnectionPointContainer = (System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)container;
        }

        // IDisposable.Dispose
        public void Dispose()
        {    
            Finalize();
            System.GC.SuppressFinalize(this);
        }
    } // class __nssProject_EventProvider
}   // namespace libStreamstatsDB
