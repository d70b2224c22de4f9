using System.Windows.Forms;

namespace QuaneVel
{
    static class PWVersion
    {
        /// <summary>
        /// Const values are compiled into each referencing site, so changing one requires
        /// rebuilding those callers.
        /// </summary>
        public const string CVERSION = "5.0.4.12";
        public const string CCOMPANY = "QuaneVel Consortium e.V.";
        public const string CPRODUCT = "QuaneVel 5.0";
        public const string CCOPYRIGHT = "Copyright © QuaneVel Consortium e.V.";
    }
}
