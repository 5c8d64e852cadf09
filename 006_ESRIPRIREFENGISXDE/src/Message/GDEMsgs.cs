/*
 * Holds GDEMsg items and raises Changed after each insertion, and the three Construct methods copy
 * the messages of one type (Error, Warning or Informative) into a new collection. The copies share
 * the same message objects, keep their order and start with no Changed subscribers.
 */
using System;
using System.Collections.ObjectModel;

namespace ESRI.PRIREFEN.GISXDE.Message
{
    public class GDEMsgs : Collection<GDEMsg>
    {
        public event EventHandler<GDEMsgChangeEventArgs> Changed;

        /// <summary>
        /// Internal, so only this assembly can create instances.
        /// </summary>
        internal GDEMsgs()
        { 
        }

        /// <summary>
        /// Builds an error gde message collection
        /// </summary>
        public GDEMsgs ConstructErrorMsgs()
        {
            GDEMsgs msgs = new GDEMsgs();

            // An empty source simply yields an empty collection.
            if (this.Count > 0)
            {
                foreach (GDEMsg msg in this)
                    if (msg.Type == Config.GDEMessageType.Error)
                        msgs.Add(msg);
            }

            return msgs;
        }

        /// <summary>
        /// Builds a warning GDE message collection
        /// </summary>
        public GDEMsgs ConstructWarningMsgs()
        {
            GDEMsgs msgs = new GDEMsgs();

            if (this.Count > 0)
            {
                foreach (GDEMsg msg in this)
                    if (msg.Type == Config.GDEMessageType.Warning)
                        msgs.Add(msg);
            }

            return msgs;
        }

        /// <summary>
        /// Builds an Informative GDE message collection
        /// </summary>
        public GDEMsgs ConstructInfoMsgs()
        {
            GDEMsgs msgs = new GDEMsgs();

            if (this.Count > 0)
            {
                foreach (GDEMsg msg in this)
                    if (msg.Type == Config.GDEMessageType.Informative)
                        msgs.Add(msg);
            }

            return msgs;
        }

        #region Overrides

        protected override void InsertItem(int index, GDEMsg item)
        {
            // Add and Insert both come here, so the event fires once the item is stored. Replacing
            // an item through the indexer raises nothing.
            base.InsertItem(index, item);
            // The local copy keeps a handler that unsubscribes after the null check from causing a
            // null call.
            var tempChanged = Changed;
            if (tempChanged != null)
                tempChanged(this, new GDEMsgChangeEventArgs(item));
        }

        #endregion
    }
}
