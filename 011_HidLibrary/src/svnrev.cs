/// <summary>
/// Holds one build version string as a compile-time constant.
/// </summary>
internal static class svnrev
{
    internal const string ver = "6.5.20616.20220405";
}
