// Stands in for the outside library ShareFunction. The parts only import its namespace and call none
// of its members, so it holds nothing more than the namespace.
namespace ShareFunction
{
    internal static class NamespaceMarker { }
}
