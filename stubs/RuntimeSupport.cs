// Stand-in for the string decoder the original build links in. The strings it hides stay
// hidden: it decodes nothing and answers String.Empty for every number.
namespace RuntimeSupport {
    internal static class RuntimeSupportCore {
        internal static string exnYuFjoV(int n) {
            return string.Empty;
        }
    }
}
