/*
 * Maps three-letter object type codes to translated display names and back, using one static list.
 * TranslateTypes must run before TranslateType, because until then the list is empty and every
 * name comes back unchanged.
 */
using System;
using System.Collections.Generic;

namespace NEX
{
    public class ObjectTypes
    {
        public static List<ObjectTypes> _typesList = new List<ObjectTypes>();

        public string ShortName { get; set; }
        public string FullName { get; set; }

        internal static List<ObjectTypes> TranslateTypes()
        {
            var LangConfig_tmp = new List<ObjectTypes>()
            {
                new ObjectTypes{ ShortName = "ADA", FullName = AGK_Translation_Loader.I18n.TXT("@ADAPTIVES") },
                new ObjectTypes{ ShortName = "CAB", FullName = AGK_Translation_Loader.I18n.TXT("@ABCURVES") },
                new ObjectTypes{ ShortName = "LAB", FullName = AGK_Translation_Loader.I18n.TXT("@ABLINES") },
                new ObjectTypes{ ShortName = "BEX", FullName = AGK_Translation_Loader.I18n.TXT("@BOUNDARIES") },
                new ObjectTypes{ ShortName = "BIN", FullName = AGK_Translation_Loader.I18n.TXT("@OBSTACLES") },
                new ObjectTypes{ ShortName = "HBE", FullName = AGK_Translation_Loader.I18n.TXT("@EXTHEADLANDS") },
                new ObjectTypes{ ShortName = "HBI", FullName = AGK_Translation_Loader.I18n.TXT("@INTHEADLANDS") },
                new ObjectTypes{ ShortName = "FLG", FullName = AGK_Translation_Loader.I18n.TXT("@FLAGS") },
            };

            // This replaces the shared list, so calling it again after a language change refreshes
            // the display names.
            _typesList = LangConfig_tmp;

            return LangConfig_tmp;
        }

        public static string TranslateType(string name)
        {
            string _typeName = name;

            if (name.Length == 3) //sigla
            {
                var read = _typesList.Find(x => x.ShortName == name.ToUpperInvariant());
                if (read != null) _typeName = read.FullName;
            }
            else
            {
                var read = _typesList.Find(x => x.FullName == name);
                if (read != null) _typeName = read.ShortName;
            }

            return _typeName;
        }
    }
}
