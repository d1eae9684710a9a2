using System;
using System.Linq;
using System.Windows.Forms;
using static MELROVAN.Tests.Driver;

namespace MELROVAN.Tests
{
    // What the tests do with a dialog a command opened, by ACAD_SCENARIO name.
    static class Scenarios
    {
        public static void Work(string scenario, Form form)
        {
            switch (scenario)
            {
                default:
                    Console.WriteLine("(dialog closed untouched)");
                    break;
            }
        }
    }
}
