/*
 * Holds the static state of the import dialog, which every IMPORT instance shares for the life of
 * the process: the last folder used, attribute names, coordinate-system flags, a percentage and a
 * language code. It also defines IMPORT_RET, the result object the command-line host reads after
 * the dialog closes. The host serializes its Featuresets list to JSON and returns its RETURN value
 * as the exit code.
 */
using System.Collections.Generic;
using System.Xml.XPath;
using IO_Teltano;
using Teltano.GeoAPI;
using Teltano.ISOXML;
using Teltano.BRIMETO.AgAPI;
using Teltano.BRIMETO.AgAPI.Models;
using Brimeto.Ag.FarmModel;
using Brimeto.Ag.FarmModel.CropZones;
using Brimeto.Ag.FarmModel.Prescription;
using Utils;
using DataSetAttribute = Brimeto.Ag.FarmModel.Prescription.DataSetAttribute;
using GarraTix.Format_ISO_XML;
using Teltano.WELVEDEX;
using Teltano.WELVEDEX.model;
using Teltano.AGRAVIS;
using Teltano.CNH.AFS;
using Teltano.FieldData;

using IO_IMPORT_GEOJSON_GUI;
using System.Windows.Forms;
using System.Security.Cryptography;
using Teltano.WELBEBEX;
using Teltano.WELBEBEX.Model;
using JSShapeFile;
using Teltano.JD;
using Teltano.JD.Model.Application;
using Teltano.JD.Model.Operation;
using Teltano.JD.Model;
using Teltano.JD.Model.Extensions;
using Teltano.PrecisionPlanting;
using Teltano.PRECISION_PLANTING.ADAPT_2020;
using Teltano.PRIVEREX;
using Teltano.PRIVEREX.model;
using Teltano.SELVATRO;
using Teltano.SELVATRO.model;
using Teltano.BRIMETO;
using Teltano.BRIMETO.Model;
using Teltano.BRIMETO.Model.ApplicationY8;
using Teltano.BRIMETO.Model.ElementY8;
using Teltano.BRIMETO.Model.TimeLogY8;
using Teltano.BRIMETO.Model.TraceFileY8;
using Teltano.BRIMETO.Model.WorkOrderY8;
using Wkx;
using Teltano.CNH;
using Teltano.WELBEBEX.Model.Setup;
using Teltano.WELBEBEX.Model.Tractor;
using Teltano.WELBEBEX.Model.Trail;
using static GarraTix.Models.ADAPT;
using GarraTix.Models.JD;
using GarraTix.Models.WELVEDEX;
using GarraTix.Models.AGRAVIS;
using Teltano.CNH.VAR;
using Teltano.CNH.QDC;
using Teltano.CNH.CN1;
using GarraTix.Models.PrecPlant;
using Teltano.PRIVEREX.model.Entities;
using Teltano.PRIVEREX.model.Enums;
using Newtonsoft.Json;
using GarraTix.Models.PRIVEREX;
using GarraTix.Models.SELVATRO;
using GarraTix.Models.GEOJSON;

namespace GarraTix
{
    public partial class IMPORT : Form
    {
        /// <summary>
        /// Starts empty. Utils.CheckLastUsedFolder returns empty for an empty value and falls back
        /// to the parent folder when this folder no longer exists.
        /// </summary>
        private static string _lastFolder = "";

        /// <summary>
        /// These attribute-name strings are static but not readonly, so any assignment inside the
        /// assembly changes the name every instance sees.
        /// </summary>
        internal static string
            SIGNAL_ATT = "Signal_Type",
            MACHINE_ATT = "MACHINE",
            ELEVATION_ATT = "Elevation",
            RATETARGET_ATT = "Rate_Target",
            RATEACTUAL_ATT = "Rate_Actual";

        /// <summary>
        /// Both flags start false and, being static, keep whatever value is set for the rest of the
        /// process.
        /// </summary>
        internal static bool _CS_ALLOWED = false,
                             _CS_CHECKED = false;

        /// <summary>
        /// Starts at 100 and is shared by all instances.
        /// </summary>
        internal static int _percent = 100;

        private static string lang = "en";
    }

    public class IMPORT_RET
    {
        /// <summary>
        /// Program returns this field directly as the exit code, so it stays at the default 0
        /// unless the dialog sets it.
        /// </summary>
        public int RETURN;
        /// <summary>
        /// The list starts empty rather than null, so a run that reads nothing serializes to an
        /// empty JSON array.
        /// </summary>
        public List<Featureset> Featuresets = new List<Featureset>();
    }
}
