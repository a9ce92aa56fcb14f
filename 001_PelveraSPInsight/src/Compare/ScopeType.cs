namespace Pelvera.SPInsight.Compare
{
    /// <summary>
    /// What a compared side's Scope names: the whole site, one web or one list (the values the
    /// live compare's explorer stores in the settings).
    /// </summary>
    public enum ScopeType
    {
        Site = 1,
        Web = 2,
        List = 3
    }
}
