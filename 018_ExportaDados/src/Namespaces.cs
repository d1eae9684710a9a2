// frmExportar.ZWLB.cs imports these namespaces of the program; no class of them is in the repo or used, so each
// holds only a marker for the import to resolve.
namespace ExportaDados.ModelsImpl { static class NamespaceMarker { } }
namespace ExportaDados.Forms { static class NamespaceMarker { } }
