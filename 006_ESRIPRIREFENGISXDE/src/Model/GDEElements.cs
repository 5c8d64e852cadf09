/*
 * Ordered child list of GDEElement that adds nothing to Collection<T>.
 */
using System.Collections.ObjectModel;

namespace ESRI.PRIREFEN.GISXDE.Model
{
    public class GDEElements : Collection<GDEElement>
    {
        public GDEElements()
        {
        }
    }
}
