// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.FieldsClass.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public class FieldsClass : Fields { }
}
