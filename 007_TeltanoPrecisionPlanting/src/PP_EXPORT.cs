/*
 * Exports a field's boundary as a shapefile with a matching column descriptor, and later writes
 * one planter configuration file that lists every field exported so far. The constructor checks
 * the license and sets the output base path. ExportPP cleans the client, farm and field names,
 * builds one multipolygon from the exterior and interior boundaries, writes the .shp and .mcd
 * files under SendTo2020, and records the names in LSucess. cfgFile reads that record, so it has
 * to be called after the exports. ExportPP does not throw to its caller: it returns false and
 * keeps the caught exception in _exception.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using Teltano.FieldData;
using Teltano.Shapefile;
using Teltano.GeoAPI;
using Teltano.Licensing;
using System.Text.RegularExpressions;
using Attribute = Teltano.GeoAPI.Attribute;

namespace Teltano.PrecisionPlanting
{
    public class PP_EXPORT
    {
        public bool authorized { get; private set; }
        /// <summary>
        /// Starts as a plain Exception, and ExportPP throws this same instance when the license
        /// check failed. After each failed export it holds the exception that was caught, but a
        /// false return caused by empty names leaves it unchanged.
        /// </summary>
        public System.Exception _exception = new Exception();





        private string _outputPath;
        private string _internalPath = "";
        private string _basePath = String.Empty;
        /// <summary>
        /// Removes every run of characters other than hyphen, space, underscore, digits, letters
        /// a–z in either case, and the À–ž range. For example, "Farm #1/North" becomes "Farm
        /// 1North".
        /// </summary>
        private string _regexExpression = "(?i)[^\\- _0-9a-zÀ-ž]+";
        /// <summary>
        /// The constructor always overwrites this default; a null rate means no RATE attribute is
        /// written.
        /// </summary>
        private double? _rate = 0;

        /// <summary>
        /// Gets one entry per successful ExportPP call, and repeated exports of the same names add
        /// duplicates. cfgFile reads it.
        /// </summary>
        private List<CFF> LSucess = new List<CFF>();
        public PP_EXPORT(string secret, string outputPath, double? rate)
        {
            LicenseProvider.Initialize(secret, "");
            // Checked once per instance; ExportPP then fails every call while this is false.
            authorized = LicenseProvider.ValidateFeature("PP-EXP");

            _outputPath = outputPath;
            _rate = rate;
            // _internalPath is empty, so the base path is just the output path.
            _basePath = Path.Combine(_outputPath, _internalPath);
        }


        public bool ExportPP(Field cField)
        {

            bool Result = false;
            string sclient = cField.ClientName;
            string sfarm = cField.FarmName;
            string sfield = cField.FieldName;

            try
            {

                if (!authorized)
                {
                    throw _exception;
                }

                // A null name makes Regex.Replace throw, and the catch below turns that into a
                // false return.
                sclient = Regex.Replace(sclient, _regexExpression, "").Trim();
                sfarm = Regex.Replace(sfarm, _regexExpression, "").Trim();
                sfield = Regex.Replace(sfield, _regexExpression, "").Trim();

                // A name made only of removed characters becomes empty here, so the field is
                // skipped and is not recorded in LSucess.
                if (string.IsNullOrEmpty(sclient) | string.IsNullOrEmpty(sfarm) | string.IsNullOrEmpty(sfield))
                {
                    return false;
                }

                bool chk_exterior = false;
                List<Boundary> boundaries_exterior = new List<Boundary>();
                List<Boundary> boundaries_interior = new List<Boundary>();



                // If Boundaries is null, this is null too, the count test fails, and the error
                // below is thrown.
                boundaries_exterior = cField.Boundaries?.Where(x => x.Type == Boundary.BoundaryType.Exterior)?.ToList();
                if (boundaries_exterior?.Count > 0)
                {

                    chk_exterior = true;

                    boundaries_interior = cField.Boundaries?.Where(x => x.Type == Boundary.BoundaryType.Interior)?.ToList();

                }

                if (!chk_exterior)
                    throw new Exception("@PP_EXP_ERROR_NO_EXT_BND");

                //Usa a funçao das utils para exportar as informações do multipolygono
                MultiPolygon multipolygon = boundaries_exterior.CreateMultiPolygon(boundaries_interior);


                // The attributes use the cleaned names, the same values that appear in the file
                // names and the cfg rows.
                var feature_info = new List<Teltano.GeoAPI.Attribute>(){
                    new Attribute ("Business", sclient),new Attribute("Farm", sfarm),
                        new Attribute ("Field", sfield),
                    };

                if(_rate.HasValue)
                    feature_info.Add(new Attribute ("RATE", _rate.Value));
                    
                multipolygon.Attributes = feature_info;

                var fsBoundary = new Featureset(GeometryType.wkbMultiPolygon)
                {
                    CoordinateType = Featureset.Coordinate_Type.GEO,
                };

                fsBoundary.AddFeature(multipolygon);
                // Saved with EPSG code 4326 to match the geographic coordinate type. The base name
                // is client_farm_field, e.g. "Acme_North_F1.shp", and the .mcd file below uses the
                // same base name.
                Writer.SaveAsSHP(fsBoundary, System.IO.Path.Combine(_basePath, "SendTo2020",
                    sclient + "_" + sfarm + "_" + sfield + ".shp"), 4326);
                CreateMcdFile(System.IO.Path.Combine(_basePath, "SendTo2020",
                    sclient + "_" + sfarm + "_" + sfield + ".mcd"));

                Result = true;

            }
            catch (Exception ex)
            {
                GC.Collect();
                _exception = ex;
                return false;

            }
            // Reached only on success, because every failure path returns early.
            LSucess.Add(new CFF(sclient, sfarm, sfield));
            GC.Collect();
            return Result;
        }

        //Função que cria os arquivos MCD
        private void CreateMcdFile(string file)
        {

            // Describes the three text attributes Business, Farm and Field; the optional RATE
            // attribute has no column here.
            var sb = "<Columns>" + Environment.NewLine;
            sb += "<Column  Key='Business' Name='Business' DataType='8' Width='32' DataUse='8' DataScope='1' Selected='False' />" + Environment.NewLine;
            sb += "<Column  Key='Farm' Name='Farm' DataType='8' Width='32' DataUse='8' DataScope='1' Selected='False' />" + Environment.NewLine;
            sb += "<Column  Key='Field' Name='Field' DataType='8' Width='32' DataUse='8' DataScope='1' Selected='False' />" + Environment.NewLine;
            sb += "</Columns>";

            File.WriteAllText(file, sb, Encoding.UTF8);
        }
        //Função que cria os arquivos CFG
        public void cfgFile()
        {
            // With no successful exports, no cfg file is written and any earlier one is left as it
            // was.
            if (LSucess.Count == 0)
                return;


            List<CFF> LCLIENT = new List<CFF>();
            List<CFF> LFARM = new List<CFF>();
            List<CFF> LFIELD = new List<CFF>();


            string Client, Farm;

            // Clients are sorted by name, farms within each client, and fields within each farm.
            // For example, exports (B,X,2), (A,Y,1), (A,X,3) give clients A,B; farms
            // (A,X),(A,Y),(B,X); fields (A,X,3),(A,Y,1),(B,X,2). Client and farm rows are unique,
            // but field rows keep duplicates.
            foreach (var CL in LSucess.GroupBy(x => x.CLIENT).OrderBy(y => y.Key).ToList().ToList())
            {
                Client = CL.Key;
                LCLIENT.Add(new CFF(Client, "", ""));
                foreach (var FA in CL.GroupBy(x => x.FARM).OrderBy(y => y.Key).ToList().ToList())
                {
                    Farm = FA.Key;
                    LFARM.Add(new CFF(Client, Farm, ""));
                    foreach (var fi in FA.OrderBy(x => x.FIELD).ToList())
                    {
                        LFIELD.Add(fi);
                    }
                }
            }

            var plantcfg = new StringBuilder();

            plantcfg.AppendLine("[Client Configurations]");
            plantcfg.AppendLine("client_name");
            foreach (CFF cl in LCLIENT)
                plantcfg.AppendLine(cl.CLIENT);
            plantcfg.AppendLine("[Farm Configurations]");
            plantcfg.AppendLine("farm_name\tfarm_client_name");
            foreach (CFF fa in LFARM)
                plantcfg.AppendLine(fa.FARM + "\t" + fa.CLIENT);
            plantcfg.AppendLine("[Field Configurations]");
            plantcfg.AppendLine("field_name\tfield_number\tfield_client_name\tfield_farm_name\tfield_size\tfield_boundary_name");
            foreach (CFF fi in LFIELD)
                plantcfg.AppendLine(fi.FIELD + "\t" + "" + "\t" + fi.CLIENT + "\t" + fi.FARM + "\t" + 0 + "\t" + fi.CLIENT + "_" + fi.FARM + "_" + fi.FIELD);
            plantcfg.AppendLine("[Crop Configurations]");
            // The crop and seed hybrid sections get headers only and no rows.
            plantcfg.AppendLine("crop_selected\tcrop_name\tpopulation_alert_deviation\tpopulation_alarm_low_pct\tsingulation_alert_limit\tspacing_alert_limit\tride_quality_alert_limit\tground_contact_alert_limit\tear_loss_per_skip\tear_loss_per_double\tear_loss_per_severe_misplacement\tear_loss_per_moderate_misplacement\tears_per_bushel\tprice_per_bushel\tloss_good_threshold\tloss_alert_threshold\tloss_alarm_threshold");
            plantcfg.AppendLine("[Seed Hybrid Configurations]");
            plantcfg.AppendLine("seed_hybrid_crop_name\tseed_hybrid_name\tseed_hybrid_size\tseed_hybrid_shape\tseed_hybrid_lot_number");


            var pathEXP = System.IO.Path.Combine(_basePath, "2020 SeedSense");

            Directory.CreateDirectory(pathEXP);

            // Overwrites any existing cfg with the whole set of exports made through this
            // instance.
            System.IO.File.WriteAllText(Path.Combine(pathEXP, "SeedSense_PlantCfg.cfg"), plantcfg.ToString(), Encoding.UTF8);



        }
        /// <summary>
        /// Holds one cleaned name triple. Client and farm rows use empty strings for the parts they
        /// do not use.
        /// </summary>
        private class CFF
        {
            public string CLIENT { get; set; }
            public string FARM { get; set; }
            public string FIELD { get; set; }

            public CFF(string client, string farm, string field)
            {
                CLIENT = client;
                FARM = farm;
                FIELD = field;
            }
        }


    }
}
