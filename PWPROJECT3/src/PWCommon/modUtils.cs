/*
 * Holds an empty class whose only member is an internal parameterless constructor.
 */
namespace PWCommon
{
    class modUtils
    {
        internal modUtils()
        {
        }
    }
}
