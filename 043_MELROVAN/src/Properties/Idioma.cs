using System.Globalization;

namespace MELROVAN.Properties
{
    /// <summary>Resource class of the language table "MELROVAN.Idioma" read by Form2.TXT (which nothing calls).</summary>
    internal class Idioma
    {
    }
}

namespace MELROVAN
{
    internal static class Program
    {
        internal static CultureInfo myCulture = CultureInfo.CurrentUICulture;
    }
}
