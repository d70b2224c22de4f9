namespace QuaneVel
{
    /// <summary> Info über die Program Version
    /// xx.x     =  Major.Minor
    /// xxx      =  Revision
    /// xxxx     =  BuildNummer
    /// </summary>
    internal static class PWVersion
    {
        /// <summary>
        /// Numbered as the class summary describes: Major.Minor, Revision, build number.
        /// </summary>
        public const string CVERSION = "5.0.4.12";
        public const string CCOMPANY = "QuaneVel Consortium e.V.";
        public const string CPRODUCT = "QuaneVel 5.0";
        public const string CCOPYRIGHT = "Copyright © QuaneVel Consortium e.V.";
     }
}
