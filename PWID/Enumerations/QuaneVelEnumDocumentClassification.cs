/*
 * Document classifications; UserManual is the only member and has the value 0.
 */
namespace PWID.Enumerations
{
    public enum QuaneVelEnumDocumentClassification
    {
        UserManual
    }
}
