using System;

namespace QuaneVel {
    internal static class PWVersion {
        /// <summary>
        /// As a const, this value is built into each caller at compile time.
        /// </summary>
        public const String CVERSION = "5.0.4.12";
        public const String CCOMPANY = "QuaneVel Consortium e.V.";
        public const String CPRODUCT = "QuaneVel 5.0";
        public const String CCOPYRIGHT = "Copyright © QuaneVel Consortium e.V.";
    }

}
