// Stands in for VBA.VbMsgBoxResult of the VBA type library (not served): the button a message box answers with.
// Values as the framework's MsgBoxResult has them.
namespace VBA
{
    public enum VbMsgBoxResult
    {
        vbOK = 1,
        vbCancel = 2,
        vbAbort = 3,
        vbRetry = 4,
        vbIgnore = 5,
        vbYes = 6,
        vbNo = 7
    }
}
