namespace Pelvera.SPInsight.Core
{
    /// <summary>
    /// The values SiteDetails.Scope takes for the level a task works on (the same numbers as the
    /// task runner's SharepointObject): a site (collection) or a list or library.
    /// </summary>
    public static class Scope
    {
        public const int Site = 2;

        public const int List = 3;
    }
}
