// Stands in for Steema.TeeChart.Styles.PointerStyles.
namespace Steema.TeeChart.Styles
{
    public enum PointerStyles { Rectangle, Circle, Triangle, DownTriangle, Cross, DiagCross, Star, Diamond, SmallDot, Nothing }
}
