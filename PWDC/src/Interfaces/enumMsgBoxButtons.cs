/*
 * Button sets passed to IDCUiWrapper.MessageBox together with its actions.
 */
namespace PWDC.Interfaces
{
	public enum enumMsgBoxButtons
	{
		Ok,
		OkCancel,
		YesNoCancel,
		YesNo
	}
}
