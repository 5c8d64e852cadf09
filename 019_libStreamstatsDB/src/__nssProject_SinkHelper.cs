/*
 * Takes Edited calls through the __nssProject interface and passes each one to the managed
 * delegate in m_EditedDelegate, doing nothing when no delegate is attached.
 */
namespace libStreamstatsDB
{
    using System.Runtime.InteropServices;

    [TypeLibType(TypeLibTypeFlags.FHidden), ClassInterface(ClassInterfaceType.None)]
    public sealed class __nssProject_SinkHelper : __nssProject
    {
        public __nssProject_EditedEventHandler m_EditedDelegate;
        public int m_dwCookie;

        public void Edited()
        {
            // The null check turns a notification with no subscriber into a no-op rather than a
            // NullReferenceException.
            if (this.m_EditedDelegate != null)
            {
                this.m_EditedDelegate();
            }
        }

        internal __nssProject_SinkHelper()
        {
            this.m_dwCookie = 0;
            this.m_EditedDelegate = null;
        }
    }
}
