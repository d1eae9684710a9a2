/*
 * When AutoCAD loads the extension, it initializes the licensing provider with the stored secret
 * and a folder path, then reports this in the editor.
 */
using System;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.ApplicationServices;
using Teltano.Licensing;
using Autodesk.AutoCAD.Runtime;

namespace AgroDop
{
    public class InitializationTest : IExtensionApplication
    {
        internal string secret = "YOUR_LICENSE_SECRET";

        public void Initialize()
        {
            Editor ed = Application.DocumentManager.MdiActiveDocument.Editor;
            // The folder path is fixed, so the licensing setup does not depend on where this
            // assembly is installed.
            LicenseProvider.Initialize(secret, "c:\\Teltano\\AgroCAD\\DLLs");
            ed.WriteMessage("Engine License Initialized.");
        }

        public void Terminate()
        {
            // Writes to the console rather than the editor.
            Console.WriteLine("Engine License Terminated...");
        }
    }
}
