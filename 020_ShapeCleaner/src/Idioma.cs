// The string table ShapeClean.TXT reads (029 has the same class). Its texts
// come through I18n; this table holds none, so TXT gives null.
namespace ShapeCleaner
{
    internal class Idioma
    {
        internal static global::System.Resources.ResourceManager ResourceManager { get; } =
            new global::System.Resources.ResourceManager("ShapeCleaner.Idioma", typeof(Idioma).Assembly);
    }
}
