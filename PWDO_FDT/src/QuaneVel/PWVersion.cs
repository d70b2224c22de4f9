namespace QuaneVel
{
    internal static class PWVersion
    {
        #region version constants 
        /// <summary>
        /// Version and branding strings for this assembly.
        /// </summary>
        public const string CVERSION = "5.0.4.12";
        public const string CCOMPANY = "QuaneVel Consortium e.V.";
        public const string CPRODUCT = "QuaneVel 5.0";
        public const string CCOPYRIGHT = "Copyright © QuaneVel Consortium e.V.";
        #endregion
    }
}
