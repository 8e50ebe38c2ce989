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
        /// <summary>Value is one of a selected list.</summary>
        In = 6,

        // Names Norrilia.Common uses (same meaning); NotReported is a bound that is not given.
        None = Undefined, NotReported = Undefined,
        GreaterThanOrEqualTo = GreaterThanOrEqual, GreaterThanEqualTo = GreaterThanOrEqual, EqGt = GreaterThanOrEqual, GreaterOrEquals = GreaterThanOrEqual,
        LessThanOrEqualTo = LessThanOrEqual, LessThanEqualTo = LessThanOrEqual, EqLt = LessThanOrEqual, LessOrEquals = LessThanOrEqual,
        Gt = GreaterThan, Greater = GreaterThan, Lt = LessThan, Less = LessThan, LessThen = LessThan,
        // Ranges (the WPF spec editors).
        Between = 200, NotBetween = 201
    }
}
