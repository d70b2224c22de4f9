// Namespaces the parts import that hold no types yet; the anchor class keeps each namespace in the assembly.
namespace PWID.Attributes { internal static class NamespaceAnchor { } }
namespace PWID.Base { internal static class NamespaceAnchor { } }
namespace PWID.Collection { internal static class NamespaceAnchor { } }
namespace PWID.Collections { internal static class NamespaceAnchor { } }
namespace PWID.Common { internal static class NamespaceAnchor { } }
namespace PWID.Components { internal static class NamespaceAnchor { } }
namespace PWID.Constants { internal static class NamespaceAnchor { } }
namespace PWID.CoreApport { internal static class NamespaceAnchor { } }
namespace PWID.Controls { internal static class NamespaceAnchor { } }
namespace PWID.Controls.LifeList { internal static class NamespaceAnchor { } }
namespace PWID.Datatypes { internal static class NamespaceAnchor { } }
namespace PWID.ExceptionHandling { internal static class NamespaceAnchor { } }
namespace PWID.Structures { internal static class NamespaceAnchor { } }
namespace PWID.Intern { internal static class NamespaceAnchor { } }
namespace PWID.GUI.Common { internal static class NamespaceAnchor { } }
namespace PWID.GUI.Interfaces { internal static class NamespaceAnchor { } }
namespace PWID.GUI.Wnd.GUI2 { internal static class NamespaceAnchor { } }
