/*
 * Fails if any public static string property of Strings yields null or empty text, then
 * spot-checks one text exactly and one by substring.
 */
using System.Linq;
using System.Reflection;
using Norrilia.Languages;
using Xunit;

public class StringsTests
{
    [Fact]
    public void EveryTextResolvesFromTheEmbeddedResources()
    {
        // GetValue(null) is valid here because only static properties are selected.
        var missing = typeof(Strings).GetProperties(BindingFlags.Public | BindingFlags.Static)
            .Where(p => p.PropertyType == typeof(string) && string.IsNullOrEmpty((string)p.GetValue(null)))
            .Select(p => p.Name).ToList();
        Assert.Empty(missing);
        Assert.Equal("Manual Offsets (m)", Strings.AashtoCenterlineOffsets);
        Assert.Contains("use the 'Reprocess File' or", Strings.ApplyFilterLong);
    }
}
