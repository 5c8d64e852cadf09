// Stand-in for the host's type ESRI.ArcGIS.esriSystem.esriUnits.
using System;

namespace ESRI.ArcGIS.esriSystem
{
    /// <summary>
    /// Unit codes run from 0 to 12, and an unset value reads as esriUnknownUnits.
    /// </summary>
    public enum esriUnits
    {
        esriUnknownUnits = 0, esriInches = 1, esriPoints = 2, esriFeet = 3, esriYards = 4, esriMiles = 5, esriNauticalMiles = 6,
        esriMillimeters = 7, esriCentimeters = 8, esriMeters = 9, esriKilometers = 10, esriDecimalDegrees = 11, esriDecimeters = 12
    }
}
