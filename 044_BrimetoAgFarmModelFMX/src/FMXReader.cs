/*
 * Collects the readable files under an FMX card folder into a folder reader. ValidateFolder first
 * looks for ISOXML task data, then walks the Data tree of customer, farm and field folders, adding
 * a field file per field and a task file per task folder. IsHarvestEvent inspects each task's
 * Coverage.dbf so harvest tasks can be left out.
 */
using System;
using System.IO;
using Brimeto.Ag.FarmModel.Shared.ShapeFile;

namespace Brimeto.Ag.FarmModel.FMX
{
    /// <summary>
    /// Reads architecture 1 FMX data
    /// </summary>
    public class FMXReader : IReader
    {
        public FMXReader()
        {
            ReadHarvestEvents = true;
            ReadHarvestISOXML = true;
        }

        public bool ReadHarvestEvents { get; set; }
        public bool ReadHarvestISOXML { get; set; }
        public string Context { get; set; }
  
        /// <summary>
        /// Builds a folder reader holding the harvest, field and task files found below the root folder
        /// </summary>
        public IFolderReader ValidateFolder(string root)
        {
            FMXFolderReader folderReader = new FMXFolderReader(root);
            string cardRoot = ReaderUtilities.BuildCardPath(root, "AgGPS");
            // When the caller passes the AgGPS card folder itself, root moves to its parent so
            // TaskData is looked for beside it; the comparison uses full paths and ignores case.
            if (String.Equals(Path.GetFullPath(root), Path.GetFullPath(cardRoot), StringComparison.OrdinalIgnoreCase))
            {
                root = System.IO.Directory.GetParent(root).FullName;
            }

            bool hasISOXMLHarvestData = false;

            // TaskData directly under root takes precedence; the card folder's TaskData is only
            // the fallback.
            string isoxmlText = Path.Combine(root, "TaskData");
            if(!Directory.Exists(isoxmlText))
                isoxmlText = Path.Combine(cardRoot, "TaskData");

            if(ReadHarvestISOXML && Directory.Exists(isoxmlText))
            {
                FMXHarvestFile harvestFile = new FMXHarvestFile(isoxmlText);
                // A TaskData folder in which the task reader finds no files adds nothing and
                // leaves hasISOXMLHarvestData false, so harvest events stay eligible below.
                if(harvestFile.HasData)
                {
                    folderReader._files.Add(harvestFile);
                    hasISOXMLHarvestData = true;
                }
            }

            string dataRoot = Path.Combine(cardRoot, "Data");
            if (Directory.Exists(dataRoot))
            {
                foreach (string customerRoot in Directory.GetDirectories(dataRoot))
                {
                    foreach (string farmRoot in Directory.GetDirectories(customerRoot))
                    {
                        foreach (string fieldRoot in Directory.GetDirectories(farmRoot))
                        {
                            folderReader._files.Add(new FMXFieldFile(fieldRoot));

                            foreach (string taskRoot in Directory.GetDirectories(fieldRoot))
                            {
                                // && binds tighter than ||: non-harvest tasks are always added,
                                // harvest tasks only when no ISOXML harvest data was found and
                                // ReadHarvestEvents is set; IsHarvestEvent runs for every task
                                // folder.
                                if(!IsHarvestEvent(taskRoot) || !hasISOXMLHarvestData && ReadHarvestEvents)
                                    folderReader._files.Add(new FMXTaskFile(taskRoot));
                            }
                        }
                    }
                }
            }

            return folderReader;
        }

        private static bool IsHarvestEvent(string eventFolder)
        {
            string coverage = System.IO.Path.Combine(eventFolder, "Coverage.dbf");
            // A missing or zero-length Coverage.dbf means the folder is not a harvest event, and
            // the file is not opened.
            if (!File.Exists(coverage) || new FileInfo(coverage).Length == 0)
                return false;

            using (DBaseReader reader = new DBaseReader(coverage))
            {
                while (reader.Read())
                {
                    var values = reader.GetValues();
                    // The first record with AppType 8 or a non-zero Moisture, Grain_Flow or
                    // Raw_moist ends the scan; if no record matches, the task is not a harvest
                    // event.
                    if (Helper.Lookup(values, "AppType", 0.0) == 8.0)
                        return true;
                    if (Helper.Lookup(values, "Moisture", 0.0) != 0)
                        return true;
                    if (Helper.Lookup(values, "Grain_Flow", 0.0) != 0)
                        return true;
                    if (Helper.Lookup(values, "Raw_moist", 0.0) != 0)
                        return true;
                }
            }

            return false;
        }
    }
}
