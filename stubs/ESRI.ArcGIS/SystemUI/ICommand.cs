// Stand-in for the host's ESRI.ArcGIS.SystemUI.ICommand.
namespace ESRI.ArcGIS.SystemUI
{
    public interface ICommand
    {
        int Bitmap { get; }
        string Caption { get; }
        string Category { get; }
        bool Checked { get; }
        bool Enabled { get; }
        int HelpContextID { get; }
        string HelpFile { get; }
        string Message { get; }
        string Name { get; }
        void OnClick();
        void OnCreate(object hook);
        string Tooltip { get; }
    }
}
