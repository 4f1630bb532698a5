// Stand-in for the hidden-string table behind ResourceStrings.Get: it decodes nothing and
// returns a placeholder made from the number, e.g. "[1142708732]".
internal static class ResourceStrings
{
    internal static string Get(int id)
    {
        return "[" + id + "]";
    }
}
