/*
 * Sorts functions into upload, download, UI and addin kinds.
 */
namespace PWDC.Classes.Functions
{
	public enum enumFunctionType
	{
		Upload,
		Download,
		UiFunction,
		AddinFunction
	}
}
