/*
 * Declares a contract requiring a readable and writable Comment string plus a SetChangeFlag
 * method.
 */
namespace PWDO_FDT.Interfaces
{
    interface IPropertySupport
    {
        string Comment { get; set; }

        void SetChangeFlag();
    }
}
