/*
 * Button sets a dialog can offer, from a single Ok up to three buttons.
 */
namespace PWDC.Classes.ViewModel
{
	public enum enumDialogButtons
	{
		Ok,
		OkCancel,
		YesNo,
		YesNoCancel,
		CancelRetryIgnore,
		RetryCancel,
	}
}
