/*
 * A callback type with no parameters and no result, which the sink helper invokes on each Edited
 * notification.
 */
namespace libStreamstatsDB
{
    using System.Runtime.InteropServices;

    [ComVisible(false)]
    public delegate void __nssProject_EditedEventHandler();
}
