/*
 * Event data that carries the one message that changed, in a read-only field set by the
 * constructor.
 */
namespace ESRI.PRIREFEN.GISXDE.Message
{
    using System;

    public class GDEMsgChangeEventArgs : EventArgs
    {
        public readonly GDEMsg ChangedItem;

        public GDEMsgChangeEventArgs(GDEMsg item)
        {
            ChangedItem = item;
        }
    }
}
