// Stand-in for the host's type ESRI.ArcGIS.GeoAnalyst.FeatureClassDescriptorClass.
using System;

namespace ESRI.ArcGIS.GeoAnalyst
{
    public class FeatureClassDescriptorClass : FeatureClassDescriptor { }
}
