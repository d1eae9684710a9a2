// Leitura.cs imports both System.ComponentModel and Teltano.Licensing, which each hold a LicenseProvider; the
// form means Teltano's.
global using LicenseProvider = Teltano.Licensing.LicenseProvider;
// Leitura.cs calls Teltano.Utils' ToUTF8 on strings without importing that namespace.
global using static Teltano.Utils.StringExtensions;
