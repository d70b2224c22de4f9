namespace PWDO_FDT.DiagnosisScan
{
   /// <summary>
   /// Octet 0 of Diagnosis status word with bitmask representation
   /// </summary>
   public enum Octet1
  {
      /// <summary>
      /// Each member is one bit of a single byte, so flags can be OR-combined and tested with a
      /// mask.
      /// </summary>
      DIA_HW_ELECTR = 0x01,
      DIA_HW_MECH = 0x02,
      DIA_TEMP_MOTOR = 0x04,
      DIA_TEMP_ELECTR = 0x08,
      DIA_MEM_CHKSUM = 0x10,
      DIA_MEASUREMENT = 0x20,
      DIA_NOT_INIT = 0x40,
      DIA_INIT_ERR = 0x80,
  }
}
