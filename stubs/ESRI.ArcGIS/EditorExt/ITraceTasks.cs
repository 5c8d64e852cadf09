// Stand-in for the host's type ESRI.ArcGIS.EditorExt.ITraceTasks.
using System;

namespace ESRI.ArcGIS.EditorExt
{
    public interface ITraceTasks
    {
        bool TraceIndeterminateFlow { get; set; }
    }
}
