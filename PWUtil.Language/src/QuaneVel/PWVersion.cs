namespace QuaneVel
{
    /// <summary>
    /// Constants are copied into callers at build time, so after a change the callers must be
    /// rebuilt.
    /// </summary>
    static class PWVersion
    {
        public const string CVERSION = "5.0.4.12";
        public const string CCOMPANY = "QuaneVel Consortium e.V.";
        public const string CPRODUCT = "QuaneVel 5.0";
        public const string CCOPYRIGHT = "Copyright © QuaneVel Consortium e.V.";
    }    
}
