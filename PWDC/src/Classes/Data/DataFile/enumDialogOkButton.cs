/*
 * Whether a dialog needs an OK button; zero-valued Unkown is the default.
 */
namespace PWDC.Classes.Data.DataFile
{
	public enum enumDialogOkButton
	{
		Unkown,
		Needed,
		NotNeeded
	}
}
