/*
 * Three button states, where Active is a step beyond Enabled.
 */
namespace PWDC.Classes.ViewModel
{
	public enum enumButtonState
	{
		Disabled,
		Enabled,
		Active,
	}
}
