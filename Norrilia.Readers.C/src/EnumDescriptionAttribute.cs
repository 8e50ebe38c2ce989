using System;

namespace Norrilia.Readers
{
    /// <summary>Display text of an enum member.</summary>
    [AttributeUsage(AttributeTargets.Field)]
    public sealed class EnumDescriptionAttribute : Attribute
    {
        public EnumDescriptionAttribute(string text) { Text = text; }
        public string Text { get; }
    }
}
