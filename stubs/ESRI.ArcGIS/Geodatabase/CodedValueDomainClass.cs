// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.CodedValueDomainClass.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public class CodedValueDomainClass : CodedValueDomain { }
}
