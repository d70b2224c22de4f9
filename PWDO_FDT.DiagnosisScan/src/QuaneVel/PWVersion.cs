using System.Runtime.CompilerServices;
using System;

namespace QuaneVel
{
    static internal class PWVersion
    {
        /// <summary>
        /// Being const, this value is embedded into each caller at compile time, so changing it
        /// requires rebuilding those callers.
        /// </summary>
        public const string CVERSION = "5.0.4.12";					// Version

        public const string CCOMPANY = "QuaneVel Consortium e.V.";	// Company
        public const string CPRODUCT = "QuaneVel 5.0";				// Product  
        public const string CCOPYRIGHT = "Copyright © QuaneVel Consortium e.V.";	// Copyright 
    }
}
