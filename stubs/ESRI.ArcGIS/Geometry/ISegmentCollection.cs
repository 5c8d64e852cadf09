// Stand-in for the host's type ESRI.ArcGIS.Geometry.ISegmentCollection.
using System;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.Geometry
{
    /// <summary>
    /// Segment(int) is stub-only; host interop has get_Segment.
    /// </summary>
    public interface ISegmentCollection
    {
        int SegmentCount { get; }
        ISegment Segment(int index);
        ISegment get_Segment(int index);
        void AddSegment(ISegment inSegment, [Optional] ref object before, [Optional] ref object after);
        void AddSegmentCollection(ISegmentCollection newSegments);
        void RemoveSegments(int index, int count, bool closeGap);
    }
}
