// Stands in for Ookii.Dialogs.WinForms.TaskDialog (not served by a registry). The callers only name the
// type (026 Form1.ShapeWriters.cs aliases it as MessageDialog); no member of it is called.
using System.ComponentModel;

namespace Ookii.Dialogs.WinForms
{
    public class TaskDialog : Component
    {
    }
}
