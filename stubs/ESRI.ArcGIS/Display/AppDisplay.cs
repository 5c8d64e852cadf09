// Stand-in for the host's ESRI.ArcGIS.Display.AppDisplay: the application's display; its focus screen is the screen
// display of the document's active view.
using System;

namespace ESRI.ArcGIS.Display
{
    public class AppDisplay : IAppDisplay
    {
        private readonly Func<IScreenDisplay> focusScreen;
        public AppDisplay(Func<IScreenDisplay> focusScreen) { this.focusScreen = focusScreen; }
        public IScreenDisplay FocusScreen { get { return focusScreen(); } }
    }
}
