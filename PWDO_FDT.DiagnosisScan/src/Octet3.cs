namespace PWDO_FDT.DiagnosisScan
{
     /// <summary>
    /// Octet 2 of Diagnosis status word with bitmask representation
    /// </summary>
    public enum Octet3
    {
        /// <summary>
        /// Only the low four bits are defined; higher bits of this octet match no member.
        /// </summary>
        DIA_MAINTENANCE_ALARM = 0x01,
        DIA_MAINTENANCE_DEMANDED = 0x02,
        DIA_FUNCTION_CHECK = 0x04,
        DIA_INV_PRO_COND = 0x08,
    }
}
