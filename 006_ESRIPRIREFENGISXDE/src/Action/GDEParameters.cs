/*
 * Ordered list of parameters shared between a caller and an action, searched linearly by
 * case-sensitive name.
 */
using System;
using System.Collections.ObjectModel;
using ESRI.PRIREFEN.GISXDE.Config;

namespace ESRI.PRIREFEN.GISXDE.Action
{
    class GDEParameters:Collection<GDEParameter>
    {
        /// <summary>
        /// Returns the first match in insertion order whatever its direction, so with duplicate
        /// names any later entry is hidden.
        /// </summary>
        internal GDEParameter Find(String name)
        {
            foreach (GDEParameter param in this)
            {
                if (param.Name == name)
                    return param;           
            }
            return null;
        }
        internal GDEParameter FindOutputParameter(String name)
        {
            foreach (GDEParameter param in this)
            {
                if (param.Name == name &&
                    param.Direction==GDEParameterDirection.output)
                    return param;   
            }
            return null;
        }
    }
}
