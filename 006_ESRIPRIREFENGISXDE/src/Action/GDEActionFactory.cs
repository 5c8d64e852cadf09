/*
 * Maps an action label to a concrete action and binds it to a workspace. Only fieldname and
 * mapextent are recognized; any other label, a null label or a null workspace gives null.
 */
using System;
using ESRI.PRIREFEN.GISXDE.Config;
using ESRI.PRIREFEN.GISXDE.Workspace;

namespace ESRI.PRIREFEN.GISXDE.Action
{
    class GDEActionFactory
    {
        /// <summary>
        /// Every call returns a fresh instance, which matters because ResolveMapExtent keeps its
        /// running extremes in instance fields.
        /// </summary>
        internal static GDEAction newGDEAction(GDEWorkspace gdeWS, String label)
        {
            if (gdeWS == null)
                return null;
            GDEActionType gdeAct = Convert(label);
            if (gdeAct == GDEActionType.Unknown)
                return null;
            if (gdeAct == GDEActionType.FieldName)
            {
                GDEAction resFieldPosition=new ResolveFieldPosition();
                resFieldPosition.GDEType = gdeAct;
                resFieldPosition.Workspace = gdeWS;
                return resFieldPosition;
            }
            else if (gdeAct == GDEActionType.MapExtent)
            {
                GDEAction resMapExtent = new ResolveMapExtent();
                resMapExtent.GDEType = gdeAct;
                resMapExtent.Workspace = gdeWS;
                return resMapExtent;
            }
            return null;
             
        }
        private static GDEActionType Convert(String label)
        {
            if (label == null)
                return GDEActionType.Unknown;
            // ToLower makes the match case-insensitive, so FieldName and FIELDNAME both map to the
            // FieldName type.
            if (label.ToLower() =="fieldname")
                return GDEActionType.FieldName;
            else if (label.ToLower() == "mapextent")
                return GDEActionType.MapExtent;
            return GDEActionType.Unknown;
        }
    }
}
