namespace PWDO_FDT.DiagnosisScan
{
    /// <summary>
    /// Octet 1 of Diagnosis status word with bitmask representation
    /// </summary>
    public enum Octet2
    {
        DIA_ZERO_ERR = 0x01,
        DIA_SUPPLY = 0x02,
        DIA_CONF_INVAL = 0x04,
        DIA_WARMSTART = 0x08,
        DIA_COLDSTART = 0x10,
        DIA_MAINTAINANCE = 0x20,
        /// <summary>
        /// Bit 0x40 has no member here, so a set 0x40 bit matches no name.
        /// </summary>
        IDENT_NUMBER_VIOLATION = 0x80		//Ident. number violation
    }
}
