namespace Telmevio.Common
{
    /// <summary>Anchor type for resource lookups of the property pages.</summary>
    public static class AssemblyInfo
    {
    }
}
