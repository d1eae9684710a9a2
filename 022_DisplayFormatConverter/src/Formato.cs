namespace Display_Format_Converter {
    using System.Collections.Generic;

    /// <summary>
    /// Source formats offered in the format list: NOME is the text shown, Formato the kind it stands for.
    /// </summary>
    internal class Formato {
        internal string NOME;
        internal Formatos Tipo;

        internal static List<Formato> LFormatosIn = new List<Formato> {
            new Formato { NOME = "Brimeto (LineFeature / Swaths)", Tipo = Formatos.BRIMETO },
            new Formato { NOME = "SHP", Tipo = Formatos.SHP_GENERICO },
        };

        /// <summary>The kind of the source format shown as nome (SHP_GENERICO for any other text).</summary>
        internal static Formatos Analisa_Formato(string nome) {
            Formato f = LFormatosIn.Find(x => x.NOME == nome);
            return f == null ? Formatos.SHP_GENERICO : f.Tipo;
        }
    }
}
