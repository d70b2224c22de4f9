namespace QuaneVel {
    /// <summary>
    /// Version and product strings shared as compile-time constants.
    /// </summary>
    static class PWVersion {
        public const string CVERSION = "5.0.4.12";
        public const string CCOMPANY = "QuaneVel Consortium e.V.";
        public const string CPRODUCT = "QuaneVel 5.0";
        public const string CCOPYRIGHT = "Copyright © QuaneVel Consortium e.V.";
    }
}
