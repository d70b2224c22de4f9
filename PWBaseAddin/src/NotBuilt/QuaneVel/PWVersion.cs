namespace QuaneVel
{
    using System;

    /// <summary>
    /// Internal version information for assemblies.
    /// </summary>
    /// <remarks>The values specified here will used in an
    /// AssemblyVersionAttribute class instanciated at compile time
    /// by CSC (C# compiler).</remarks>
    internal static class PWVersion
    {
        /// <summary>
        /// Version Number.
        /// </summary>
        /// <remarks>
        /// The numbers have the following meaning:
        /// 
        /// 1. Major Version
        /// 2. Minor Version
        /// 3. Build Number
        /// 4. Revision
        /// 
        /// Incrementing the major version is for radical changes, usually
        /// changes are not compatible between major version numbers (very rare).
        /// 
        /// Minor version should be incremented if major new features arrive (rare).
        /// 
        /// Incrementing the build number is for any changes, also bugfixes which
        /// are not backward compatible (common).
        /// 
        /// Revision should be incremented to provide a bugfix which is backward compatible (common).
        /// </remarks>
        public const string CVERSION = "5.0.4.12";

        /// <summary>
        /// Company Name
        /// </summary>
        public const string CCOMPANY = "QuaneVel Consortium e.V.";

        /// <summary>
        /// Product Name (for Assembly Version Info)
        /// </summary>
        public const string CPRODUCT = "QuaneVel 5.0";

        /// <summary>
        /// Copyright Info
        /// </summary>
        public const string CCOPYRIGHT = "Copyright © "+CCOMPANY;
    }
}
