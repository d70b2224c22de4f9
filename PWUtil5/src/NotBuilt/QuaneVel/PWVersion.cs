namespace QuaneVel
{
    internal static class PWVersion
    {
        /// <summary>
        /// Current PWUtil version
        /// </summary>
        public const string CVERSION = /*VERSION_BEGIN*/"5.0.4.12"/*VERSION_END*/;

        /// <summary>
        /// Being const, these strings are built into each referencing assembly when it compiles.
        /// </summary>
        public const string CCOMPANY = "QuaneVel Consortium e.V.";
        public const string CPRODUCT = "QuaneVel 5.0";
        public const string CCOPYRIGHT = "Copyright © QuaneVel Consortium e.V.";
    }
}
