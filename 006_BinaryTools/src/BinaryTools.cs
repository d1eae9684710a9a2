using System;
using System.Windows.Forms;
using System.IO;
using ManagedBinaryProcessor;

namespace BinaryTools
{
    public class SaveBinary
    {
        private static ManagedBinaryProcessor.BinaryWriter _writer = null;	// Writer for the EvenByteDelta binary format
        private static int _lastRowWritten = -1;            // Last row successfully written to the binary file.
        private static bool _lockedDefinitions = false;     // Flag indicating if the column definitions have been locked.

        /// <summary>
        /// Saves the binary data for a given field.
        /// File Name determines the folder and the name of the file to be written.
        /// </summary>
        /// <param name="fileName">File Name of the spatial yield binary file</param>
        /// <param name="fieldErid">The erid of the field associated with this binary file.</param>
        /// <param name="taskErid">Task for the binary file being written.</param>
        /// <param name="session">Session for the task of the binary file being written.</param>
        /// <param name="binarySet">The binary data to be written.</param>
        public static void Save(string fileName, string fieldErid, string taskErid, string session, EvenByteDeltaSet binarySet)
        {
            // Static state survives between calls, so both the definition lock and the row cursor
            // are reset first; otherwise a second save would skip defining columns and start
            // writing past row zero.
            _lockedDefinitions = false;
            _lastRowWritten = -1;

            // Nothing is written when the writer cannot be created or opened, and the caller gets
            // no error back.
            if (OpenWriter(fileName, fieldErid, taskErid, session))
            {
                try
                {
                    DefineColumns(binarySet);
                    // Columns must be defined and locked before any row is written, because values are
                    // set by column position and those positions come from the definition order.
                    WriteColumns(binarySet);
                }
                finally
                {
                    CloseWriter();
                }
            }
        }

        /// <summary>
        /// Opens the writer for writing to a binary file based upon the given file name, field, task, session information. This file
        /// may exist in the binary folder already or does not need to exist in the binary folder.
        /// </summary>
        /// <param name="fileName">Resolved file name of the binary file to write.</param>
        /// <param name="field">The erid of the field associated with this binary file.</param>
        /// <param name="task">The erid of the task associated with this binary file.</param>
        /// <param name="session">Session association with the binary file.</param>
        /// <returns>Returns true indicating the writer is open for writing and false indicating it is not open for writing.</returns>
        private static bool OpenWriter(string fileName, string field, string task, string session)
        {
            // An already open writer is reused as is, and the new file, field, task and session
            // metadata are not applied to it.
            if (!IsWriterOpen())
            {
                _writer = BinaryProcessor.CreateWriter("EvenByteDelta");
                if (_writer != null)
                {
                    _writer.ActivateLogging(false);
                    _writer.ActivateExternalLogging(false);

                    string workingFolder = Path.GetDirectoryName(fileName);
                    string binaryFileName = Path.GetFileName(fileName);
                    // Values are wrapped in double quotes with no escaping, so a path or id that
                    // contains a quote would break the key=value metadata string.
                    string revisionMetaData = "WorkingFolder=\"" + workingFolder + "\";FileName=\"" + binaryFileName + "\";Session=\"" +
                        session +
                        "\";Task=\"" + task + "\";Field=\"" + field + "\"";

                    ManagedErrorCodes errorCode = _writer.Open(revisionMetaData);
                    if (errorCode != ManagedErrorCodes.ErrorCodeSuccess)
                    {
                        // On a failed open the writer is closed, so IsWriterOpen reports false and
                        // Save skips the rest.
                        CloseWriter();
                    }
                }
            }

            return IsWriterOpen();
        }

        /// <summary>
        /// Define the columns to be written to the binary file.
        /// </summary>
        /// <param name="binarySet">The data to be written and it's column definitions.</param>
        private static void DefineColumns(EvenByteDeltaSet binarySet)
        {
            // Definitions are locked only once per open writer; a second pass would try to
            // redefine columns that are already fixed.
            if (_lockedDefinitions)
            {
                return;
            }

            int i = 0;
            // Definition rows are taken in table order, and that order becomes the column position
            // used later by WriteColumnData, so the definitions table and the data columns must
            // line up.
            for (i = 0; i < binarySet.ColumnDefinitions.RowCount; i++)
            {
                // Any type other than "Delta" is treated as a choice column, including a
                // misspelled or empty type.
                if (binarySet.ColumnDefinitions[i].ColumnType == "Delta")
                {
                    DefineDeltaColumn(binarySet.ColumnDefinitions[i]);
                }
                else
                {
                    DefineChoiceColumn(binarySet.ColumnDefinitions[i]);
                }
            }

            ManagedErrorCodes errorCode = _writer.LockDefinitions();
            // If locking fails the flag stays false, and rows are still written afterwards.
            if (errorCode == ManagedErrorCodes.ErrorCodeSuccess)
            {
                _lockedDefinitions = true;
            }
        }

        /// <summary>
        /// Defines a delta encoded column of data to be written to the binary file.
        /// </summary>
        /// <param name="columnDefinition">The definition data for the delta column.</param>
        private static void DefineDeltaColumn(DefinitionsRow columnDefinition)
        {
            DeltaDefinition columnDef = new DeltaDefinition();
            columnDef.SetID(columnDefinition.ID);
            columnDef.SetInfrequentlyChangesFlag(columnDefinition.InfrequentlyChanges);
            // Precision and MaxDelta are only set for columns that change often; infrequently
            // changing columns keep the writer defaults even when values are given.
            if (!columnDefinition.IsNull("Precision") && !columnDefinition.InfrequentlyChanges)
            {
                columnDef.SetPrecision(columnDefinition.Precision);
            }
            if (!columnDefinition.IsNull("MaxDelta") && !columnDefinition.InfrequentlyChanges)
            {
                columnDef.SetMaxDelta(columnDefinition.MaxDelta);
            }

            // The position the writer assigns is returned through the ref argument and then
            // discarded, because the position is assumed to follow definition order.
            short columnPosition = 0;
            _writer.DefineColumn(ref columnPosition, columnDef);
        }

        /// <summary>
        /// Defines choice columns of data to be written to the binary file.
        /// </summary>
        /// <param name="columnDefinition">The definition data for the choice column.</param>
        private static void DefineChoiceColumn(DefinitionsRow columnDefinition)
        {
          ChoiceDefinition columnDef = new ChoiceDefinition();
          columnDef.SetID(columnDefinition.ID);
          columnDef.SetInfrequentlyChangesFlag(columnDefinition.InfrequentlyChanges);
          if (!columnDefinition.IsNull("Choices"))
          {
              // Choices are split on commas with no trimming, so "a, b" gives the choices "a" and
              // " b", and a choice that contains a comma cannot be stored.
              string[] choices = columnDefinition.Choices.Split(',');
              foreach (string choice in choices)
              {
                  columnDef.AddChoice(choice);
              }
          }

          short columnPosition = 0;
          _writer.DefineColumn(ref columnPosition, columnDef);
        }

        /// <summary>
        /// Write the column data to the binary file.
        /// </summary>
        /// <param name="binarySet">The data to be written.</param>
        private static void WriteColumns(EvenByteDeltaSet binarySet)
        {
            // Writing resumes after the last committed row, so rows already written on this open
            // writer are not written again.
            int nextRowToWrite = _lastRowWritten + 1;
            while (nextRowToWrite < binarySet.BinaryData.RowCount)
            {
                for (short column = 0; column < binarySet.BinaryData.ColumnCount; column++)
                {
                    WriteColumnData(nextRowToWrite, column, binarySet);
                }

                WriteRow();
                nextRowToWrite++;
                // The cursor moves forward only after the row has been written and committed,
                // which keeps it equal to the last row the file holds.
                _lastRowWritten++;
            }
        }

        /// <summary>
        /// Writes a column value.
        /// </summary>
        /// <param name="row">Row containing the column data.</param>
        /// <param name="column">Column containing the value to write.</param>
        /// <param name="binarySet">The binary data to be written.</param>
        private static void WriteColumnData(int row, short column, EvenByteDeltaSet binarySet)
        {
            object columnValue = binarySet.BinaryData[row][column];
            // Null and DBNull values are not set, so whatever the writer already holds for that
            // column is written with the row.
            if ((columnValue != null) && (columnValue.GetType() != typeof(DBNull)))
            {
                if (binarySet.ColumnDefinitions[column].ColumnType == "Delta")
                {
                    // Delta columns must hold a boxed double; an int or a string in the cell
                    // throws an InvalidCastException here.
                    _writer.SetColumn(column, new ColumnValue((double)columnValue));
                }
                else
                {
                    _writer.SetColumn(column, new ColumnValue(columnValue.ToString()));
                }
            }

            // Null out the binary column data if it exists.
            binarySet.BinaryData.SetBinaryColumnData(row, column, null);
        }

        /// <summary>
        /// Write the accumulated values in the row.
        /// </summary>
        private static void WriteRow()
        {
            // Write adds the row that was built up from SetColumn calls, and Commit is called for
            // every row.
            _writer.Write();
            _writer.Commit();
        }

        /// <summary>
        /// Closes the writer.
        /// </summary>
        private static void CloseWriter()
        {
            if (IsWriterOpen())
            {
                _writer.Close();
            }

            // The state is reset even when the writer was never opened, so the next Save starts
            // clean.
            _lastRowWritten = -1;
            _lockedDefinitions = false;
        }

        private static bool IsWriterOpen()
        {
            return ((_writer != null) && _writer.IsOpen());
        }
    }

    /// <summary>
    /// Cordinate pair used in Universal Transverse Mercator (UTM) and geographic coordinates.
    /// </summary>
    public struct Coord
    {
        private double _x;
        private double _y;

        public Coord(double x, double y)
        {
            _x = x;
            _y = y;
        }

        public double X
        {
            set { _x = value; }
            get { return _x; }
        }
        public double Y
        {
            set { _y = value; }
            get { return _y; }
        }
    };

    /// <summary>
    /// Perform projection on geographic coordinates so they can be 
    /// used in map displays.
    /// </summary>
    public class Projection
    {
        /// <summary>
        /// These are truncated constants; they differ slightly from DegreeRadianFactor, so UTM
        /// results and GetDistance use slightly different conversions.
        /// </summary>
        private static double CONST_RAD2DEG = 57.29577951;
        private static double CONST_DEG2RAD = 0.0174532925;
        private static double DegreeRadianFactor = Math.PI / 180;

        public static Coord LLToUTM(double lat, double lon, out int zoneNumber)
        {
            // The zone is fixed at -1, so the central meridian always comes from the longitude and
            // the else branch is never taken.
            int zone = -1;
            double equatorialRadius = 6378137.00;
            double eccentricitySquared = 0.00669438;
            double k0 = 0.9996;
            double F, dlon = 0;
            double Ko2, anu, A;
            double Tan2oflat, eta2;
            double Sf1, Sf2;

            double LatInRadians, LonInRadians;
            double CentrMerInRadians;

            //since we are using doubles, convert latitude and longitude
            //to radian values
            LatInRadians = lat * CONST_DEG2RAD;
            LonInRadians = lon * CONST_DEG2RAD;

            if (zone == -1)
            {
                // Longitudes within 6 degrees of Greenwich are handled apart from the rest; the
                // general formula below gives the same meridians there.
                if (lon > -6.0 && lon < 0)
                {
                    dlon = -3.0;
                }
                else if (lon < 6.0 && lon >= 0)
                {
                    dlon = 3.0;
                }
                else
                {
                    // The result is the zone's lower multiple of 6 plus 3. For example, lon = 20
                    // gives Floor(20/6) = 3, so 18 + 3 = 21; lon = -20 gives -24 + 3 = -21.
                    dlon = System.Math.Floor(lon / 6) * 6 + 3;
                }
            }
            else
            {
                dlon = (System.Math.Abs(zone) - 1) * 6 - 180 + 3;
            }

            CentrMerInRadians = dlon * CONST_DEG2RAD;

            // Zones are numbered 1 to 60 from -180 degrees. For example, lon = 20 gives (200/6) =
            // 33, plus 1, which is zone 34. The southern hemisphere is shown by a negative zone
            // number, and UTMtoLL relies on that sign.
            zoneNumber = ((int)((lon + 180) / 6)) + 1;
            if (lat < 0)
            {
                zoneNumber = -1 * zoneNumber;
            }

            // This is the second eccentricity squared, e'^2 = e^2 / (1 - e^2).
            Ko2 = eccentricitySquared / (1 - eccentricitySquared);
            anu = equatorialRadius / System.Math.Sqrt(1 - eccentricitySquared * System.Math.Sin(LatInRadians) * System.Math.Sin(LatInRadians));
            Tan2oflat = System.Math.Tan(LatInRadians) * System.Math.Tan(LatInRadians);
            eta2 = Ko2 * System.Math.Cos(LatInRadians) * System.Math.Cos(LatInRadians);
            // A is the term of the series: the longitude offset from the central meridian scaled
            // by cos(lat).
            A = System.Math.Cos(LatInRadians) * (LonInRadians - CentrMerInRadians);

            // F is the meridional arc length from the equator to the latitude, in meters.
            F = equatorialRadius *
                ((1 - (eccentricitySquared / 4) - 3 * eccentricitySquared * eccentricitySquared / 64 - 5 * eccentricitySquared * eccentricitySquared * eccentricitySquared / 256) * LatInRadians -
                (3 * eccentricitySquared / 8 + 3 * eccentricitySquared * eccentricitySquared / 32 + 45 * eccentricitySquared * eccentricitySquared * eccentricitySquared / 1024) * System.Math.Sin(2 * LatInRadians) +
                (15 * eccentricitySquared * eccentricitySquared / 256 + 45 * eccentricitySquared * eccentricitySquared *
                 eccentricitySquared / 1024) * System.Math.Sin(4 * LatInRadians) -
                (35 * eccentricitySquared * eccentricitySquared * eccentricitySquared / 3072) * System.Math.Sin(6 * LatInRadians));

            // The easting series is offset by a false easting of 500000 m, so points on the
            // central meridian map to 500000.
            Sf1 = k0 * anu * (A + (1 - Tan2oflat + eta2) * A *
                 A * A / 6 +
                 (5 - 18 * Tan2oflat + Tan2oflat * Tan2oflat + 72 * eta2 - 58 * Ko2) * A * A * A * A *
                 A /
                 120) + 500000;

            Sf2 = k0 * (F + anu * System.Math.Tan(LatInRadians) * (A * A / 2 +
                      (5 - Tan2oflat + 9 * eta2 + 4 * eta2 * eta2) * A * A * A * A / 24 +
                      (61 - 58 * Tan2oflat + Tan2oflat * Tan2oflat + 600 * eta2 - 330 * Ko2) * A * A * A * A * A * A / 720));

            // The zone is always -1, so neither branch can be true and no false northing is ever
            // added. Southern results therefore come out with negative northings, while UTMtoLL
            // subtracts 10000000 for negative zones.
            if (((lat < 0) && (zone < 0)) || ((lat > 0) && (zone != -1) && (zone < 0)))
            {
                Sf2 = Sf2 + 10000000.0;
            }

            Coord answer = new Coord(Sf1, Sf2);
            return answer;
        }

        public static Coord UTMtoLL(Coord inputPoint, int ZoneNumber)
        {
            double Result, dphi1;
            double latitude, longitude;
            double k0 = 0.9996;

            double equatorialRadius = 6378137.00;
            double eccentricitySquared = 0.00669438;
            double Ko2;
            double n = (1 - System.Math.Sqrt(1 - eccentricitySquared)) /
                      (1 + System.Math.Sqrt(1 - eccentricitySquared));
            double Cn, phif, Psp, dlon, U;
            double NEUP, Ru, E1t;

            // Remove the false easting and, in the southern hemisphere, the false northing.
            double X = inputPoint.X - 500000.00;
            double Y = inputPoint.Y;
            // A negative zone marks the southern hemisphere; its magnitude is then used to find
            // the central meridian.
            if (ZoneNumber < 0)
            {
                Y = Y - 10000000.0;
                ZoneNumber = -1 * ZoneNumber;
            }

            // This is the central meridian of the zone. For example, zone 34 gives 33*6 - 180 + 3
            // = 21 degrees.
            dlon = (((ZoneNumber - 1) * 6) - 180 + 3);

            Ko2 = eccentricitySquared / (1 - eccentricitySquared);

            NEUP = Y / k0;
            // This is the rectifying latitude, the arc length divided by the same series factor
            // used in LLToUTM.
            phif = NEUP / (equatorialRadius * (1 - (eccentricitySquared / 4) -
                        3 * eccentricitySquared *
                        eccentricitySquared / 64 - 5 * eccentricitySquared * eccentricitySquared * eccentricitySquared /
                        256));

            // This is the footpoint latitude, found by correcting the rectifying latitude with a
            // series in n.
            dphi1 = phif + (3.0 * n / 2.0 - 27.0 * n * n * n / 32.0) * System.Math.Sin(2.0 * phif) +
                       (21.0 * n * n / 16.0 - 55.0 * n * n * n * n / 32.0) * System.Math.Sin(4.0 * phif) +
                       (151.0 * n * n * n / 96.0) * System.Math.Sin(6.0 * phif);

            Ru = equatorialRadius / System.Math.Sqrt(1 - eccentricitySquared * System.Math.Sin(dphi1) * System.Math.Sin(dphi1));
            Psp = System.Math.Tan(dphi1) * System.Math.Tan(dphi1);
            U = Ko2 * System.Math.Cos(dphi1) * System.Math.Cos(dphi1);

            E1t = equatorialRadius * (1 - eccentricitySquared) / System.Math.Pow(1 - eccentricitySquared * System.Math.Sin(dphi1) * System.Math.Sin(dphi1), 1.5);
            Cn = X / (Ru * k0);

            Result = dphi1 - Ru * System.Math.Tan(dphi1) / E1t * (Cn * Cn / 2 -
                                                              (5 + 3 * Psp + 10 * U - 4 * U * U -
                                                               9 * Ko2) * Cn * Cn * Cn * Cn / 24 +
                                                              (61 + 90 * Psp + 298 * U + 45 * Psp * Psp -
                                                               252 * Ko2 - 3 * U * U) * Cn * Cn * Cn *
                                                              Cn * Cn * Cn / 720);

            latitude = Result * CONST_RAD2DEG;

            Result = (Cn - (1 + 2 * Psp + U) * Cn * Cn * Cn / 6 +
                            (5 - 2 * U + 28 * Psp - 3 * U * U + 8 * Ko2 +
                             24 * Psp * Psp) * Cn * Cn * Cn * Cn * Cn / 120) / System.Math.Cos(dphi1);
            longitude = dlon + Result * CONST_RAD2DEG;

            // The result is returned as (longitude, latitude), with X as the longitude, while
            // LLToUTM takes its input as latitude first.
            Coord answer = new Coord(longitude, latitude);
            return answer;
        }

        // Compute the distance between two geographic points. The returned result is in meters.
        public static double GetDistance(double latitude1, double longitude1, double latitude2, double longitude2)
        {
            double distance;
            
            // Convert the latitudes and longitudes to radians.
            double degreeLatitude1 = latitude1 * DegreeRadianFactor;
            double degreeLongitude1 = longitude1 * DegreeRadianFactor;

            double degreeLatitude2 = latitude2 * DegreeRadianFactor;
            double degreeLongitude2 = longitude2 * DegreeRadianFactor;

            double diffLongitude = degreeLongitude2 - degreeLongitude1;
            double diffLatitude = degreeLatitude2 - degreeLatitude1;

            // This is the haversine formula, and Atan2 keeps it stable for both very short
            // distances and nearly opposite points.
            double sinLatitude = Math.Pow(Math.Sin(diffLatitude / 2), 2);
            double cosLatitude = Math.Cos(degreeLatitude1) * Math.Cos(degreeLatitude2);
            double sinLongitude = Math.Pow(Math.Sin(diffLongitude / 2), 2);

            double a = sinLatitude + (cosLatitude * sinLongitude);
            double arcTangent = 2 * Math.Atan2(Math.Sqrt(a), Math.Sqrt(1 - a));

            // Radius of the world in meters.
            const double RADIUS_OF_WORLD = 6372795.0;
            distance = RADIUS_OF_WORLD * arcTangent;
            return distance;
        }
    }

    /// <summary>
    /// Identify a binary record column number.
    /// WARNING - Do not change the order of this enum or it will break existing 
    /// binary data.
    /// </summary>
    public enum BinaryColumns
    {
        LatitudeColumn = 0,
        LongitudeColumn = 1,
        DeltaDistanceColumn = 2,
        HeadingColumn = 3,
        ElapsedTimeColumn = 4,
        MeterColumn = 5
    }

    /// <summary>
    /// WARNING - Do not change this enum or it will break existing machine config files.
    /// </summary>
    public enum EquipmentElements
    {
        vrRelativeHumidity = 0,
        vrAirTemperature = 1,
        vrSoilTemperature = 2,
        vrWindSpeed = 3,
        vrAppHeightTarget = 4,
        vrAppRateMassTarget = 5,
        vrAppRateVolumeTarget = 6,
        vrSeedDepthTarget = 7,
        vrSeedRateMassTarget = 8,
        vrSeedRateSeedsTarget = 9,
        vrTillageDepthTarget = 10,
        dtApplicationMethod = 11,
        dtSeedingApplicationMethod = 12,
        dtSoilMoisture = 13,
        dtWindDirection = 14,
        dtSkyCondition = 15,
        vrAppRateMassMeasured = 16,
        vrAppRateVolumeMeasured = 17,
        vrSeedRateMassMeasured = 18,
        vrSeedRateSeedsMeasured = 19,
        vrYieldMass = 20,
        vrYieldWetMassForage = 21,
        vrLengthOfCut = 22,
        vrInoculantDosing = 23,
        vrFuelRatePerHour = 24,
        vrYieldWetMass = 25,
        vrHarvestMoisture = 26,
        vrAppRateMassMetered = 27,
        vrAppRateVolumeMetered = 28,
        vrSeedRateMassMetered = 29,
        vrSeedRateSeedsMetered = 30,
        vrAppRateMassControl = 31,
        vrAppRateVolumeControl = 32,
        vrSeedRateMassControl = 33,
        vrSeedRateSeedsControl = 34
    }
}
