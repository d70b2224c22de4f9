/*
 * Groups a device variant with its info text and order code, each copied once by the constructor
 * into get-only properties.
 */
namespace PWID.Classes
{
    public class QuaneVelDeviceVariant
    {
        public string Variant { get; }
        public string VariantInfo { get; }
        public string OrderCode { get; }

        public QuaneVelDeviceVariant(string variant, string variantinfo, string ordercode)
        {
            Variant = variant;
            VariantInfo = variantinfo;
            OrderCode = ordercode;
        }
    }
}
