/*
 * Checks the generated string resources: the public static string properties must number 716, and
 * each must be non-blank and equal the text of the German resource set, which falls back to the
 * neutral resources. The theory checks that three format strings accept the given number of
 * arguments and place every one of them in the text.
 */
using System.Globalization;
using System.Linq;
using System.Reflection;
using RENVATECStrings.Properties;
using Xunit;

public class ResourcesTests
{
    [Fact]
    public void EveryKeyHasText_AlsoInAnotherCultureSet()
    {
        var props = typeof(Resources).GetProperties(BindingFlags.Public | BindingFlags.Static)
            .Where(p => p.PropertyType == typeof(string)).ToList();
        // The count fails whenever a key is added or removed, so it has to be updated along with
        // the resources.
        Assert.Equal(716, props.Count);
        // the set GetResoureceStrings sends for a culture without its own resources
        var set = Resources.ResourceManager.GetResourceSet(new CultureInfo("de"), true, true);
        foreach (var p in props)
        {
            var text = (string)p.GetValue(null);
            Assert.False(string.IsNullOrWhiteSpace(text), p.Name);
            Assert.Equal(text, set.GetString(p.Name));
        }
    }

    [Theory]
    [InlineData(nameof(Resources.RENVATECLoggerAPIBaseFormat), 2)]
    [InlineData(nameof(Resources.Dao_CannotFindHostErrorMessage), 1)]
    [InlineData(nameof(Resources.Dao_CannotUploadFilesForObjectMessage), 1)]
    public void FormatStringTakesCallersArguments(string key, int count)
    {
        // The arguments arg0, arg1 and so on are distinct, so each can be found in the formatted
        // text; string.Format throws if the text refers to more arguments than are given.
        var args = Enumerable.Range(0, count).Select(i => (object)("arg" + i)).ToArray();
        var text = string.Format(Resources.ResourceManager.GetString(key), args);
        Assert.All(args, a => Assert.Contains((string)a, text));
    }
}
