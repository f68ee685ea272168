// Stands in for the outside library ShareClass. The parts only import its namespace and call none of
// its members, so it holds nothing more than the namespace.
namespace ShareClass
{
    internal static class NamespaceMarker { }
}
