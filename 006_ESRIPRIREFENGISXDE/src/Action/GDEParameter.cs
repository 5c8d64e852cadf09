/*
 * Holds one named value in an action's parameter collection, with a direction that marks outputs
 * appended by actions; Value is untyped, and readers cast it to the type they expect.
 */
using System;
using ESRI.PRIREFEN.GISXDE.Config;

namespace ESRI.PRIREFEN.GISXDE.Action
{
    class GDEParameter
    {
        private String m_sName = "";
       


        private Object m_oValue;
        private GDEParameterDirection m_Direction;

        internal String Name
        {
            get
            {
                return m_sName;
            }
            set
            {
                // A null name is stored as an empty string, so Name is never null and Find(null)
                // never matches.
                m_sName = value == null ? "" : value;
            }
        }

     
        internal Object Value
        {
            get
            {
                return m_oValue;
            }
            set
            {
                m_oValue = value;
            }
        }
      

      
        internal GDEParameterDirection Direction
        {
            get
            {
                return m_Direction;
            }
            set
            {
                m_Direction = value;
            }
        }

    }
}
