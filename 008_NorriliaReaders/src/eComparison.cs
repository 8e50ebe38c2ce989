namespace Norrilia.Readers
{
    /// <summary>
    /// Comparison operator; Undefined is zero so an unset value compares nothing.
    /// </summary>
    public enum eComparison
    {
        Undefined = 0,
        LessThan = 1,
        LessThanOrEqual = 2,
        Equal = 3,
        GreaterThanOrEqual = 4,
        GreaterThan = 5,
    }
}
