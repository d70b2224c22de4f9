namespace QuaneVel
{
  static class PWVersion
  {
    public const string CVERSION = "5.0.4.12";
    public const string CCOMPANY = "Northwind Group";
    public const string CPRODUCT = "QuaneVel 5.0";
    public const string CCOPYRIGHT = "Copyright © Northwind Group";
  }
}
