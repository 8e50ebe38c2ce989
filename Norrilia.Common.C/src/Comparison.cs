/*
 * Stores an eComparison as the integer value of a TGInt32 property and converts between the enum,
 * its stored int, its localized display text and its symbol form. The instance ToString and
 * GetValue read the same stored int, so both see whatever SetValue last wrote.
 */
using System;

using LORDATIX.Properties;
using Norrilia.Languages;
using Norrilia.Readers;

namespace Norrilia.Common;

public sealed class Comparison : TGInt32
{
    /// <summary>
    /// The null-forgiving operator only silences the compiler, so a null name is still passed to
    /// the base constructor.
    /// </summary>
    public Comparison(int aiID, string? asName)
        : base(aiID, asName!)
    {

    }

    /// <summary>
    /// Builds an unnamed property with ID 0 and writes the enum's integer straight into
    /// InternalValue.
    /// </summary>
    public Comparison(eComparison aiType)
        : this(0, string.Empty)
    {
        InternalValue = (int)aiType;
    }

    public eComparison GetValue()
    {
        // The stored int is cast back without a range check, so a number outside the enum comes
        // back as an unnamed eComparison value.
        return (eComparison)InternalValue;
    }

    public void SetValue(eComparison aoValue)
    {
        // Converts the enum to its integer and hands it to the integer SetValue overload.
        SetValue((int)aoValue);
    }

    public override string ToString()
    {
        return ToString(GetValue());
    }

    public static string ToString(eComparison Value)
    {
        switch (Value)
        {
            case eComparison.Equal:
                {
                    return Strings.ComparisonEqual;
                }

            case eComparison.GreaterThan:
                {
                    return Strings.ComparisonGreaterThan;
                }

            case eComparison.GreaterThanOrEqual:
                {
                    return Strings.ComparisonGreaterThanOrEqual;
                }

            case eComparison.LessThan:
                {
                    return Strings.ComparisonLessThan;
                }

            case eComparison.LessThanOrEqual:
                {
                    return Strings.ComparisonlessThanOrEqual;
                }

            case eComparison.Undefined:
                {
                    return Strings.ComparisonUndefined;
                }
        }

        // Any value not listed above, including an out-of-range cast, gives an empty string rather
        // than an exception.
        return "";
    }

    /// <summary>
    /// Accepts only the exact symbols "=", "&gt;", "&gt;=", "&lt;" and "&lt;="; null, blank, padded
    /// or unknown text gives Undefined.
    /// </summary>
    public static eComparison Parse(string Value)
    {
        if (string.IsNullOrWhiteSpace(Value))
        {
            return eComparison.Undefined;
        }

        return Value switch
        {
            "=" => eComparison.Equal,
            ">" => eComparison.GreaterThan,
            ">=" => eComparison.GreaterThanOrEqual,
            "<" => eComparison.LessThan,
            "<=" => eComparison.LessThanOrEqual,
            _ => eComparison.Undefined,
        };
    }
}
