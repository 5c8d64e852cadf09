/*
 * A message record holding a type, a text and the local time at which it was built; none of these
 * can be changed afterwards, and null text is stored as an empty string.
 */
namespace ESRI.PRIREFEN.GISXDE.Message
{
    using System;
    using System.Runtime.CompilerServices;

    using ESRI.PRIREFEN.GISXDE.Config;

    #region GDE Message Classes
 

    /// <summary>
    /// GDE Message
    /// </summary>
    public class GDEMsg
    {

        #region private variables

        private GDEMessageType m_Type = GDEMessageType.Informative;
        private string m_Message = string.Empty;
        private DateTime m_datetime;

        #endregion

        internal GDEMsg(GDEMessageType type, string message)
        {
            if (message == null)
            {
                message = "";
            }

            this.m_Type = type;
            this.m_Message = message;
            // DateTime.Now gives local time, so timestamps follow the machine's time zone.
            this.m_datetime = DateTime.Now;

            if (message.StartsWith("Collection"))
            {
                this.m_Type = type;
            }
        }

        public GDEMessageType Type
        {
            get
            {
                return this.m_Type;
            }
        }

        public string Message
        {
            get
            {
                return this.m_Message;
            }
        }

        public DateTime Time
        {
            get
            {
                return this.m_datetime;
            }
        }
    }
    #endregion
}
