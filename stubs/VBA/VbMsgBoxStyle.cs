// Stands in for VBA.VbMsgBoxStyle of the VBA type library (not served): the button style of a message box.
// Part 019 uses vbOKOnly; the value is the one the framework's MsgBoxStyle.OkOnly has.
namespace VBA
{
    public enum VbMsgBoxStyle
    {
        vbOKOnly = 0
    }
}
