using System;
using System.ComponentModel;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;

namespace ALNENEX.Tests
{
    // Runs in a process of its own: calls ALNENEX's Main and, once its form is open, works it as a user
    // does. AL_DELIM names the delimiter radio to check; "Ler" is clicked with AL_CSV already typed in the
    // file dialog, whose "Open" is then clicked; after the preview, AL_COORD picks the coordinate system (-1 clears
    // it), AL_ATT sets "attributes", and "Importar" is clicked. Other windows (message boxes) are closed and
    // printed; the preview's columns are printed.
    static class Driver
    {
        static int step;

        [STAThread]
        static void Main()
        {
            var timer = new Timer { Interval = 200 };
            timer.Tick += (s, e) =>
            {
                Form form = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f is ALNENEX && f.Visible);
                if (form == null) return;
                foreach (Form other in Application.OpenForms.Cast<Form>().Where(f => !(f is ALNENEX)).ToList())
                {
                    // The file dialog (its file name already typed) and message boxes: their default button.
                    Console.WriteLine("WINDOW " + other.GetType().Name + " " + other.Text);
                    if (other.AcceptButton != null) other.BeginInvoke(new Action(other.AcceptButton.PerformClick));
                    else other.BeginInvoke(new Action(other.Close));
                    return;
                }
                if (Field<BackgroundWorker>(form, "bgw").IsBusy) return;
                switch (step++)
                {
                    case 0:
                        Field<RadioButton>(form, Environment.GetEnvironmentVariable("AL_DELIM") ?? "rbPontoVirgula").Checked = true;
                        Field<OpenFileDialog>(form, "dgOpen").FileName = Environment.GetEnvironmentVariable("AL_CSV");
                        // Clicked after this tick returns: Mono does not tick a timer again while its handler runs.
                        form.BeginInvoke(new Action(Field<Button>(form, "btnLerTXT").PerformClick));
                        break;
                    case 1:
                        Console.WriteLine("COLUMNS " + string.Join(",", Field<ComboBox>(form, "listLat").Items.Cast<object>()));
                        Console.WriteLine("PICKED " + Field<int>(form, "poslat") + " " + Field<int>(form, "poslong") + " " + Field<int>(form, "poselev"));
                        Console.WriteLine("ROWS " + Field<ListView>(form, "listDados").Items.Count);
                        Console.WriteLine("COORDS " + string.Join(",", Field<ComboBox>(form, "listCoords").Items.Cast<object>()));
                        int coord = int.Parse(Environment.GetEnvironmentVariable("AL_COORD") ?? "0");
                        if (coord < 0) Field<ComboBox>(form, "listCoords").SelectedIndex = -1;
                        else if (coord < Field<ComboBox>(form, "listCoords").Items.Count) Field<ComboBox>(form, "listCoords").SelectedIndex = coord;
                        Field<CheckBox>(form, "cbAtt").Checked = Environment.GetEnvironmentVariable("AL_ATT") != "0";
                        Console.WriteLine("IMPORT " + Field<Button>(form, "btnImporta").Enabled);
                        Field<Button>(form, "btnImporta").PerformClick();
                        break;
                    default:
                        break;
                }
            };
            timer.Start();
            typeof(ALNENEX).Assembly.GetType("ALNENEX.Program").GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, null);
            Console.WriteLine("END");
        }

        static T Field<T>(object o, string name) => (T)o.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(o);
    }
}
