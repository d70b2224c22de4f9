namespace QuaneVel
{
	/// <summary>
	/// Const values are copied into referencing assemblies when those are compiled.
	/// </summary>
	internal static class PWVersion
	{
		public const string CVERSION = "5.0.4.12";
		public const string CCOMPANY = "QuaneVel Consortium e.V.";
		public const string CPRODUCT = "QuaneVel 5.0";
		public const string CCOPYRIGHT = "Copyright © QuaneVel Consortium e.V.";
	}
}
