// Stand-in for Crownwood.DotNetMagic.Common (the enumerations the callers set), written from this program's callers.
namespace Crownwood.DotNetMagic.Common
{
    public enum VisualStyle { Office2003 = 1 }

    public enum LayoutDirection { Horizontal, Vertical }
}
