// Example of 006_BinaryTools: saves a small yield set to a binary file, loads it back and prints it.
using System;
using System.Data;
using System.IO;
using BinaryTools;

namespace BinaryToolsExample
{
    class Program
    {
        static void Main(string[] args)
        {
            // A relative name from the first argument, or example.ebd, is resolved against the
            // current folder, so the printed path is absolute.
            string file = Path.GetFullPath(args.Length > 0 ? args[0] : "example.ebd");

            var set = new EvenByteDeltaSet();
            // Three numeric Delta columns and a Choice column whose last argument is the list
            // "Soja,Milho".
            set.ColumnDefinitions.AddDefinitionsRow("Latitude", false, "Delta", 0, 0.0000001, string.Empty);
            set.ColumnDefinitions.AddDefinitionsRow("Longitude", false, "Delta", 0, 0.0000001, string.Empty);
            set.ColumnDefinitions.AddDefinitionsRow("Yield", false, "Delta", 0, 0.01, string.Empty);
            set.ColumnDefinitions.AddDefinitionsRow("Crop", true, "Choice", 0, 0, "Soja,Milho");
            double[,] points = { { -23.5500, -46.6300, 3.412 }, { -23.5501, -46.6301, 3.587 }, { -23.5502, -46.6302, 3.498 } };
            for (int i = 0; i < points.GetLength(0); i++)
            {
                DataRow row = set.BinaryData.NewBinaryRecordRow();
                // The four values follow the definition order: latitude, longitude, yield, then a
                // crop taken from that list.
                row.ItemArray = new object[] { points[i, 0], points[i, 1], points[i, 2], "Soja" };
                set.BinaryData.AddBinaryRecordRow(row);
            }
            SaveBinary.Save(file, "field-1", "task-1", "1", set);
            Console.WriteLine("Saved " + set.BinaryData.RowCount + " rows to " + file);

            var loader = new LoadBinary();
            Console.WriteLine("Columns: " + string.Join(", ", loader.GetColumns(file)));
            Console.WriteLine("Data blocks at: " + string.Join(", ", loader.LoadOffsets(file)));

            var loaded = new EvenByteDeltaSet();
            // The constructed loader is not kept; the rows are read afterwards from loaded, the
            // set passed to it.
            new LoadBinary(file, 0, loaded);
            foreach (DataRow row in loaded.BinaryData.Rows)
                Console.WriteLine(string.Join("\t", row.ItemArray));
            // The sample points step 0.0001 degree in each coordinate, so the first and last
            // points differ by 0.0002. The casts need the loaded coordinate columns to hold
            // doubles.
            DataRow first = loaded.BinaryData[0], last = loaded.BinaryData[loaded.BinaryData.RowCount - 1];
            Console.WriteLine("Distance first to last: " + Projection.GetDistance((double)first[0], (double)first[1], (double)last[0], (double)last[1]).ToString("F2") + " m");
        }
    }
}
