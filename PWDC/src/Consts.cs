/*
 * Holds two string constants: an add-in identifier and a settings name.
 */
namespace PWDC
{
    class Consts
    {
        public const string CADDIN_ID = "{5F25B385-9066-4CEA-869C-7ED38A22EF80}";
        public const string CREG_SETTINGS = "Settings";
    }
}
