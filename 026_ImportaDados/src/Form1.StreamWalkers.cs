/*
 * Walks the data streams of a loaded source on a background worker and turns their geometry and
 * attributes into coordinate and text lists for the CriaShape* methods. Recorded log blocks become
 * lines, points or coverage; field boundaries become one shape per ring part; flag sessions become
 * points or lines; curved track and AB guidance lines become points or lines depending on the
 * form's radio buttons. Each walker resets and then advances the stream's shape, part and point
 * cursors, checks worker.CancellationPending inside its loops and sets e.Cancel before leaving.
 * Progress is shown on pbrImport through Invoke, with the maximum set before a loop and a
 * percentage label drawn over the bar after each step. LimpaDir removes generated files from the
 * _dirDados folder.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Ookii.Dialogs.WinForms;

using RallaRia.VALVIDEX.Models;
using RallaRia.VALVIDEX.Models.RCD;
using RallaRia.VALVIDEX.Models.RCD.Setup;
using DotSpatial.Topology;
using RallaRia.VALVIDEX.Models.RCD.Spatial;
using DotSpatial.Data;
using DotSpatial.Projections;
using RallaRia.VALVIDEX.Models.RCD.Enums;
using AGK_Translation_Loader;
using RallaRia.VALVIDEX.Models.RCD.Log;
using RallaRia.VALVIDEX.Models.RCD.Enterprise;
using RallaRia.VALVIDEX.SpatialTools.Interfaces;
using RallaRia.RepresentationSystem;

namespace ImportaDados
{
    public partial class Form1 : Form
    {
        /// <summary>
        /// Deletes files from the _dirDados folder according to TIPO: "Transfers" removes only
        /// matching files, "TUDO" removes every file, and any other value deletes nothing. A file
        /// that cannot be deleted is skipped without an error, so the method finishes even when
        /// some files stay behind.
        /// </summary>
        private static void LimpaDir(string TIPO)
        {
            // Directory.GetFiles lists only the top level of the folder, so files in subfolders
            // are not touched.
            foreach (string arq in Directory.GetFiles(_dirDados))
            {
                if (TIPO == "Transfers")
                {
                    // The test is a case-sensitive substring match on the full path returned by
                    // GetFiles, so a name such as "transfer.shp" in lower case does not match.
                    if (arq.Contains("Transfer") || arq.Contains("CONTORNO"))
                    {
                        try
                        {
                            File.Delete(arq);
                        }
                        catch
                        {
                            // A failed delete moves on to the next file instead of stopping the
                            // cleanup.
                            continue;
                        }
                    }
                }
                else if (TIPO == "TUDO")
                {
                    // In "TUDO" mode every top-level file is attempted, whatever its name.
                    try
                    {
                        File.Delete(arq);
                    }
                    catch
                    {
                        continue;
                    }
                }

            }

        }





        /// <summary>
        /// Reads every log block of a recorded stream and builds the data for one output shape:
        /// tipo 1 gives a line, 2 points with signal and map attributes, 3 coverage with an
        /// implement width. fonte picks the horizontal position source: 1 the spatial layer, 2 the
        /// vehicle GPS reference, 3 the implement GPS reference; elevation is read from the spatial
        /// layer in every case. l is passed on to the shape builders and c is only shown in the
        /// progress label. Returns false on cancellation, on a GPS read failure, or when tipo 1
        /// collected no coordinates.
        /// </summary>
        private bool PercorreLog(
            ILogStream stream, int l, int c, int tipo, int fonte, bool completo,
            int cota, string dLimite, System.ComponentModel.BackgroundWorker worker,
            System.ComponentModel.DoWorkEventArgs e)
        {
            // coords holds one entry per shape across all blocks, plus a (0,0) marker after each
            // block.
            List<Coordinate> coords = new List<Coordinate>();
            // _signal is a flat list filled only for tipo 2: six values per shape, followed by
            // whatever FetchMeterValues appends for that shape.
            List<string> _signal = new List<string>();
            // _map collects, for tipo 2, the triples built by ReadFromLogOperations for every
            // shape.
            List<string> _map = new List<string>();

            // Only set for tipo 3; it ends up holding the width read for the last shape that was
            // processed.
            double width = 0.0;
            bool falha = false;

            // vai para a thread de UI
            pbrImport.Invoke((MethodInvoker)delegate ()
            {
                // The bar is reset on the UI thread because this method runs on the worker; the
                // maximum is the block count, so each finished block is one step.
                pbrImport.Value = 0;
                pbrImport.Minimum = 0;
                pbrImport.Maximum = stream.LogBlocks.Count;
            });

            // total is only used in the "Item c/total" progress label.
            int total = lsbPexportar.Items.Count;
            foreach (ILogBlock logBlock in stream.LogBlocks)
            {

                if (worker.CancellationPending)
                {
                    e.Cancel = true;
                    return false;
                }

                // The task region of the block's config holds both the spatial layer walked here
                // and the implements and measurements read further down.
                ILogTaskRegion tasklog = logBlock.ConfigBlock.TaskRegion;

                ILogTaskRegionSpatialShapeLayer spatialLayer = tasklog.SpatialLayer;
                // The cursor has to be reset before MoveToNextShape so that the walk starts at the
                // first shape of this block.
                spatialLayer.ResetShapeCursor();

                //contagem de segundos para ponto e meia cota
                List<DateTime> momento = new List<DateTime>();
                int qtMomentos = 0;
                while (spatialLayer.MoveToNextShape())
                {

                    if (worker.CancellationPending)
                    {
                        e.Cancel = true;
                        return false;
                    }

                    // Source 1 takes latitude and longitude from the recorded spatial layer
                    // itself.
                    if (fonte == 1)
                    {
                        double lat = spatialLayer.Latitude.Value.SourceValue;
                        double lon = spatialLayer.Longitude.Value.SourceValue;
                        double alt = spatialLayer.Elevation.Value.SourceValue;

                        // Coordinate takes X first, so X is longitude and Y is latitude, with
                        // elevation as Z.
                        coords.Add(new Coordinate(lon, lat, alt));

                        // For points, six values are appended in a fixed order: heading, delta
                        // distance, GPS accuracy, vertical accuracy, signal text and time. The
                        // shape builders read _signal in this order.
                        if (tipo == 2) // --- MONTA DADOS DO PONTO ---
                        {
                            double head = spatialLayer.Heading.Value.SourceValue;
                            double spc = spatialLayer.DeltaDistance.Value.SourceValue;
                            double gpsa = spatialLayer.GPSAccuracy.Value.SourceValue;
                            double azi = spatialLayer.GPSVerticalAccuracy.Value.SourceValue;
                            DefinedTypeValue sinal = spatialLayer.SignalType.Value;
                            string operador = ExtraiSinal(sinal);

                            // The "HH:mm:ss" format is a 24-hour clock, so 2:05:09 PM becomes
                            // "14:05:09".
                            string timstp = spatialLayer.Time.ToString("HH:mm:ss");

                            // vincula os momentos
                            momento.Add((DateTime)spatialLayer.Time);

                            _signal.Add(head.ToString());
                            _signal.Add(spc.ToString());
                            _signal.Add(gpsa.ToString());
                            _signal.Add(azi.ToString());
                            _signal.Add(operador);
                            _signal.Add(timstp.ToString());
                        }
                    }

                    // Source 2 replaces only latitude and longitude with the vehicle GPS
                    // reference. Any exception ends the whole call with false, and everything
                    // collected so far is dropped.
                    if (fonte == 2)
                    {
                        try
                        {
                            INavigationReference vehicleGps = GetVehicleGPSNavigationReference(logBlock);

                            double lat = vehicleGps.Latitude.Value.SourceValue;
                            double lon = vehicleGps.Longitude.Value.SourceValue;
                            double alt = spatialLayer.Elevation.Value.SourceValue;

                            coords.Add(new Coordinate(lon, lat, alt));

                            if (tipo == 2) // --- MONTA DADOS DO PONTO ---
                            {
                                double head = spatialLayer.Heading.Value.SourceValue;
                                double spc = spatialLayer.DeltaDistance.Value.SourceValue;
                                double gpsa = spatialLayer.GPSAccuracy.Value.SourceValue;
                                double azi = spatialLayer.GPSVerticalAccuracy.Value.SourceValue;
                                DefinedTypeValue sinal = spatialLayer.SignalType.Value;
                                string operador = ExtraiSinal(sinal);

                                string timstp = spatialLayer.Time.ToString("HH:mm:ss");

                                // vincula os momentos
                                momento.Add((DateTime)spatialLayer.Time);

                                _signal.Add(head.ToString());
                                _signal.Add(spc.ToString());
                                _signal.Add(gpsa.ToString());
                                _signal.Add(azi.ToString());
                                _signal.Add(operador);
                                _signal.Add(timstp.ToString());
                            }
                        }
                        catch
                        {
                            falha = true;
                            return false;
                        }
                    }

                    // Source 3 works like source 2 but reads the implement GPS reference, and it
                    // also stops the whole import of this stream on the first exception.
                    if (fonte == 3)
                    {
                        try
                        {
                            INavigationReference implementGps = GetImplementGPSNavigationReference(logBlock);

                            double lat = implementGps.Latitude.Value.SourceValue;
                            double lon = implementGps.Longitude.Value.SourceValue;
                            double alt = spatialLayer.Elevation.Value.SourceValue;

                            coords.Add(new Coordinate(lon, lat, alt));

                            if (tipo == 2) // --- MONTA DADOS DO PONTO ---
                            {
                                double head = spatialLayer.Heading.Value.SourceValue;
                                double spc = spatialLayer.DeltaDistance.Value.SourceValue;
                                double gpsa = spatialLayer.GPSAccuracy.Value.SourceValue;
                                double azi = spatialLayer.GPSVerticalAccuracy.Value.SourceValue;
                                DefinedTypeValue sinal = spatialLayer.SignalType.Value;
                                ExtraiSinal(sinal);

                                string timstp = spatialLayer.Time.ToString("HH:mm:ss");

                                // vincula os momentos
                                momento.Add((DateTime)spatialLayer.Time);

                                _signal.Add(head.ToString());
                                _signal.Add(spc.ToString());
                                _signal.Add(gpsa.ToString());
                                _signal.Add(azi.ToString());
                                _signal.Add(sinal.ToString().Substring(13));
                                _signal.Add(timstp.ToString());
                            }
                        }
                        catch
                        {
                            falha = true;
                            return false;
                        }
                    }

                    if (falha)
                    {
                        return false;
                    }

                    // --- MONTA DADOS DO TRANSFERS, OPERATION E AREA ---
                    try
                    {
                        if (tipo == 3) // --- MONTA DADOS DO TRANSFERS ---
                        {
                            // Uses the width setting of the first implement in the task region;
                            // the value is read again for each shape.
                            width = tasklog.Implements[0].EquipmentDefinition.ImplementSettings.Width.Distance.SourceValue;
                        }

                    }
                    catch
                    {
                        // If there is no implement or the width cannot be read, the width falls
                        // back to 0 rather than failing the block.
                        width = 0;
                    }

                    // --- MONTA DADOS DA OPERAÇÃO ---
                    if (tipo == 2)
                    {
                        // Both are new for each shape and passed by ref, so a FetchMeterValues
                        // call can see what the earlier calls on the same meter set.
                        DefinedTypeValue implementType = null;
                        VariableNumber cropType = null;
                        foreach (ITaskMeasurement measurement in logBlock.ConfigBlock.TaskRegion.TaskMeasurements)
                        {
                            if (worker.CancellationPending)
                            {
                                e.Cancel = true;
                                return false;
                            }

                            // Only meters that have rates add values; the four elements are read
                            // in the order target, control, measured, metered.
                            if (measurement.Meter.HasRates)
                            {
                                FetchMeterValues(measurement.Meter.TargetElement, ref implementType, ref cropType, _signal);
                                FetchMeterValues(measurement.Meter.ControlElement, ref implementType, ref cropType, _signal);
                                FetchMeterValues(measurement.Meter.MeasuredElement, ref implementType, ref cropType, _signal);
                                FetchMeterValues(measurement.Meter.MeteredElement, ref implementType, ref cropType, _signal);
                            }
                        }

                        // The map triples are built from the whole config block and added once for
                        // each shape, so a block with N shapes adds them N times.
                        List<string> pontoMapa = ReadFromLogOperations(logBlock, worker, e);
                        _map.AddRange(pontoMapa);
                    }

                    // qtMomentos counts the shapes read in the current block and starts at zero
                    // again for each block.
                    qtMomentos++;
                } // FIM SHAPELOG

                if (falha)
                {
                    return false;
                }
                // The (0,0) entry marks the end of a block. For two blocks with three shapes each,
                // coords holds 8 entries: 3 points, marker, 3 points, marker.
                coords.Add(new Coordinate(0, 0));

                // vai para a thread de UI
                pbrImport.Invoke((MethodInvoker)delegate ()
                {
                    // The bar steps once per block; Refresh clears it before the label is drawn,
                    // so the text does not pile up on top of old text.
                    pbrImport.Increment(1);
                    pbrImport.Refresh();
                    // With Maximum 4 and Value 1 this gives (100/4)*1 = 25, which the "#" format
                    // prints as "25".
                    double percent = (100.0 / pbrImport.Maximum) * pbrImport.Value;
                    // The label is painted straight onto the control with CreateGraphics, so it
                    // lasts only until the bar is repainted again.
                    pbrImport.CreateGraphics().DrawString("Item " + c.ToString() + "/" + total.ToString() + " - " + I18n.TXT("@JD_IMP_pbrImport_PONTOS") + " (" + percent.ToString("#") + "%)", new Font("Arial", (float)10.25, FontStyle.Bold), Brushes.Red, new PointF(pbrImport.Width / 2 - 110, pbrImport.Height / 2 - 8));
                });

            } // FIM LOGBLOCK
            if (!falha)
            {
                if (tipo == 1)
                {
                    // Because a marker is added after each block, the count is above zero whenever
                    // the stream has at least one block.
                    if (coords.Count > 0)
                    {
                        // The line builder gets the list with its (0,0) block markers still in
                        // place.
                        CriaShapeLinha(l, coords, _signal, completo, dLimite, worker, e);

                        return true;
                    }
                    else
                    {
                        return false;
                    }
                }
                if (tipo == 2)
                {
                    // The point builder gets the marker entries too, together with the signal and
                    // map lists and the cota value.
                    CriaShapePonto(l, coords, _signal, _map, completo, cota, worker, e);

                    return true;
                }
                if (tipo == 3)
                {
                    // Coverage drops the markers and any real point at exactly (0,0): from
                    // [(10,20),(0,0),(11,21)] only the two real points are kept.
                    CriaShapeCoverage(l, coords.FindAll(v => v.X != 0 || v.Y != 0), _signal, width, completo, worker, e);
                    return true;
                }
                // A tipo other than 1, 2 or 3 builds nothing and still reports success.
                return true;
            }
            return false;
        }

        /// <summary>
        /// Builds the applied-area values of a log block. Every meter with rates, on every section
        /// of every equipment configuration, adds its values to pontoMapa through
        /// FetchMeterValuesForMap. Those values are then read as pairs and each pair becomes a
        /// triple: both raw strings and a computed applied area.
        /// </summary>
        private static List<String> ReadFromLogOperations(ILogBlock logBlock, System.ComponentModel.BackgroundWorker worker,
            System.ComponentModel.DoWorkEventArgs e)
        {
            List<string> pontoMapa = new List<string>();
            List<string> areas = new List<string>();
            double bin, bApp, areaAplicada;


            foreach (IEquipmentConfiguration ce in logBlock.ConfigBlock.EquipmentConfigurations)
            {
                // On cancellation, break leaves only the current loop; each outer loop checks
                // again on its next pass and stops too, so the method returns with whatever was
                // collected up to then.
                if (worker.CancellationPending)
                {
                    e.Cancel = true;
                    break;
                }

                foreach (ISection section in ce.Sections)
                {
                    if (worker.CancellationPending)
                    {
                        e.Cancel = true;
                        break;
                    }
                    var sectionID = section.ID;
                    var type = section.RecordingStateElement.SpatialColumn.Value.ValueType;
                    double widthQ = section.Width.SourceValue;

                    foreach (IMeter measurement in section.ReferringMeters)
                    {

                        if (worker.CancellationPending)
                        {
                            e.Cancel = true;
                            break;
                        }

                        if (measurement.HasRates)
                        {
                            // implementType and cropType start fresh for each meter and are shared
                            // by ref across that meter's four element calls.
                            DefinedTypeValue implementType = null;
                            VariableNumber cropType = null;
                            FetchMeterValuesForMap(measurement.TargetElement, ref implementType, ref cropType, pontoMapa);
                            FetchMeterValuesForMap(measurement.ControlElement, ref implementType, ref cropType, pontoMapa);
                            FetchMeterValuesForMap(measurement.MeasuredElement, ref implementType, ref cropType, pontoMapa);
                            FetchMeterValuesForMap(measurement.MeteredElement, ref implementType, ref cropType, pontoMapa);
                        }
                    }
                }
            }


            // The list is read two entries at a time; with an odd count the last entry has no
            // partner and is left out. For five entries, only pairs 0–1 and 2–3 are used.
            for (int i = 0; i < pontoMapa.Count - 1; i += 2)
            {
                if (worker.CancellationPending)
                {
                    e.Cancel = true;
                    break;
                }

                areas.Add(pontoMapa[i]);
                if (pontoMapa[i] != "")
                {
                    bApp = Convert.ToDouble(pontoMapa[i]);
                }
                else
                {
                    bApp = 0;
                }

                // Both raw strings are copied to the output ahead of the computed value, so areas
                // grows three entries for each pair.
                areas.Add(pontoMapa[i + 1]);
                if (pontoMapa[i + 1] != "")
                {
                    bin = Convert.ToDouble(pontoMapa[i + 1]);
                }
                else
                {
                    bin = 0;
                }

                // The first value of a pair is treated as a percentage taken off the second: 20
                // and 50 give 50 * ((100 - 20) / 100) = 40.
                areaAplicada = bin * ((100 - bApp) / 100);
                areas.Add(areaAplicada.ToString());
            }
            return areas;
        }

        /// <summary>
        /// Turns the field boundary of a stream into shapes, one CriaShapeLimite call per part of
        /// every shape whose type is recognized. The field, farm and client names come from the
        /// stream. l is increased for each part, so each part gets its own index. Any exception
        /// ends the walk quietly; shapes that were already created stay in place.
        /// </summary>
        private void PercorreBoundary(IFieldImportExportStream stream, int l, System.ComponentModel.BackgroundWorker worker, System.ComponentModel.DoWorkEventArgs e)
        {
            List<Coordinate> coords = new List<Coordinate>();

            try
            {
                IBoundary boundary = stream.Boundary;

                ISpatialShapeLayer spatialLayer = boundary.ShapeLayer;


                // vai para a thread de UI
                pbrImport.Invoke((MethodInvoker)delegate ()
                {
                    pbrImport.Minimum = 0;
                    // The maximum is the shape count, but the bar is stepped once per part.
                    pbrImport.Maximum = (int)spatialLayer.ShapeCount;
                });

                // Resetting the shape cursor makes the walk start at the first boundary shape.
                spatialLayer.ResetShapeCursor();
                // These values are declared outside the loops, so they keep their last setting
                // from one shape to the next.
                string tipo = "";
                String nomeIBoundary = "";
                string passAg = "";

                while (spatialLayer.MoveToNextShape())
                {

                    if (worker.CancellationPending)
                    {
                        e.Cancel = true;
                        break;
                    }

                    // The type column maps 0 to Exterior, 2 to Interior, 4 to Headland Exterior
                    // and 5 to Headland Interior.
                    switch (boundary.SpatialColumns[BoundaryColumnType.Type].Value)
                    {
                        case 0:
                            tipo = "Exterior";
                            break;
                        case 2:
                            tipo = "Interior";
                            break;
                        case 4:
                            tipo = "Headland Exterior";
                            break;
                        case 5:
                            tipo = "Headland Interior";
                            break;
                        default:
                            // Inside the switch, continue moves on to the next shape of the while
                            // loop, so a shape of any other type is skipped without being drawn or
                            // counted on the bar.
                            continue;
                    }

                    // Parts are walked with their own cursor, which is reset for each shape.
                    spatialLayer.CurrentShape.ResetPartCursor();

                    while (spatialLayer.CurrentShape.MoveToNextPart())
                    {

                        if (worker.CancellationPending)
                        {
                            e.Cancel = true;
                            break;
                        }

                        // Looks for the interior attribute whose ID matches the shape's attribute
                        // reference. If none matches, the name and passable text from the last
                        // match are kept.
                        foreach (IBoundaryAttribute IBoundary in boundary.InteriorBoundaryAttributes)
                        {
                            if (boundary.SpatialColumns[BoundaryColumnType.AttributeRefEId].Value == IBoundary.ID)
                            {
                                nomeIBoundary = IBoundary.Name;
                                // Passability is stored as the text "Sim" or "Não" for the output
                                // attributes.
                                if (IBoundary.IsPassable)
                                {
                                    passAg = "Sim";
                                }
                                else
                                {
                                    passAg = "Não";
                                }
                            }
                        }

                        // The point cursor of each part is reset before it is read, so each part
                        // is read from its first point.
                        spatialLayer.CurrentShape.CurrentPart.ResetPointCursor();

                        while (spatialLayer.CurrentShape.CurrentPart.MoveToNextPoint())
                        {
                            double lat = spatialLayer.CurrentShape.CurrentPart.CurrentPoint.X.SourceValue;
                            double lon = spatialLayer.CurrentShape.CurrentPart.CurrentPoint.Y.SourceValue;

                            // The point's X and Y are stored in that order as X and Y of the
                            // coordinate.
                            coords.Add(new Coordinate(lat, lon));
                        }

                        // Each part becomes a shape of its own, carrying the ring type and the
                        // interior attribute values found above.
                        CriaShapeLimite(l, stream.Field.Name, stream.Field.Farm.Name, stream.Field.Farm.Client.Name, tipo, nomeIBoundary, passAg, coords);

                        l += 1;
                        // Clearing the list after each call keeps the next part from also getting
                        // this part's points.
                        coords.Clear();

                        // vai para a thread de UI
                        pbrImport.Invoke((MethodInvoker)delegate ()
                        {
                            pbrImport.Increment(1);
                            pbrImport.Refresh();
                            double percent = (100.0 / pbrImport.Maximum) * pbrImport.Value;
                            pbrImport.CreateGraphics().DrawString(I18n.TXT("@JD_IMP_pbrImport_LIMITES2") + " (" + percent.ToString("#") + "%)", new Font("Arial", (float)10.25, FontStyle.Bold), Brushes.Red, new PointF(pbrImport.Width / 2 - 150, pbrImport.Height / 2 - 8));
                        });
                    }
                }
            }
            catch (System.Exception)
            {

            }
        }

        /// <summary>
        /// Collects the points of every flag session layer, splitting them into a point list and a
        /// line list by flag type, and stores a client, farm, field and flag-name entry in
        /// infoLayer for each shape. After the walk only one kind of output is built, chosen by the
        /// type of the last session layer. Returns false on cancellation or on any exception, and
        /// in both cases nothing is built.
        /// </summary>
        private bool PercorreFlags(IFieldFlagStream stream, int l, System.ComponentModel.BackgroundWorker worker, System.ComponentModel.DoWorkEventArgs e)
        {
            List<Coordinate> coordsPonto = new List<Coordinate>();
            List<Coordinate> coordsLinha = new List<Coordinate>();
            List<List<string>> infoLayer = new List<List<string>>();
            // tipoFlag is overwritten by each session layer, so after the loop it holds the type
            // of the last one; with no layers it stays Point.
            FlagType tipoFlag = FlagType.Point;
            bool falha = false;
            int qtFlags = 0;
            try
            {

                foreach (IFlagSessionLayer flag in stream.FlagSessionLayers)
                {
                    if (worker.CancellationPending)
                    {
                        e.Cancel = true;
                        return false;
                    }

                    qtFlags += 1;

                    tipoFlag = flag.FlagType;

                    // vai para a thread de UI
                    pbrImport.Invoke((MethodInvoker)delegate ()
                    {
                        pbrImport.Minimum = 0;
                        // The bar maximum is reset for each session layer, so the progress shows
                        // one layer at a time.
                        pbrImport.Maximum = (int)flag.ShapeLayer.ShapeCount;
                    });

                    ISpatialShapeLayer ssl = flag.ShapeLayer;
                    ssl.ResetShapeCursor();
                    while (ssl.MoveToNextShape())
                    {

                        if (worker.CancellationPending)
                        {
                            e.Cancel = true;
                            return false;
                        }

                        // Reads the shape's CurrentPart directly, without resetting or advancing a
                        // part cursor.
                        IPart ip = ssl.CurrentShape.CurrentPart;
                        ip.ResetPointCursor();
                        while (ip.MoveToNextPoint())
                        {

                            if (worker.CancellationPending)
                            {
                                e.Cancel = true;
                                return false;
                            }

                            var lat = ip.CurrentPoint.X.SourceValue;
                            var lon = ip.CurrentPoint.Y.SourceValue;

                            // AB and Dash flags add to the line list and Point flags to the point
                            // list; a flag of any other type adds no coordinates but still adds an
                            // infoLayer entry.
                            if (flag.FlagType == FlagType.AB | flag.FlagType == FlagType.Dash)
                            {
                                coordsLinha.Add(new Coordinate(lat, lon));
                            }
                            else if (flag.FlagType == FlagType.Point)
                            {
                                coordsPonto.Add(new Coordinate(lat, lon));
                            }
                        }

                        // One entry is added per shape, in the order client, farm, field, flag
                        // name, whatever the shape's point count.
                        List<string> info = new List<string>();
                        info.Add(stream.Field.Farm.Client.Name);
                        info.Add(stream.Field.Farm.Name);
                        info.Add(stream.Field.Name);
                        info.Add(flag.NamedFlag.Name);
                        infoLayer.Add(info);

                        // vai para a thread de UI
                        pbrImport.Invoke((MethodInvoker)delegate ()
                        {
                            pbrImport.Increment(1);
                            double percent = (100.0 / pbrImport.Maximum) * pbrImport.Value;
                            pbrImport.CreateGraphics().DrawString(I18n.TXT("@JD_IMP_pbrImport_FLAGS") + " (" + percent.ToString("#") + "%)", new Font("Arial", (float)10.25, FontStyle.Bold), Brushes.Red, new PointF(pbrImport.Width / 2 - 130, pbrImport.Height / 2 - 8));
                        });
                    }
                }
            }
            catch
            {
                // Any exception sets falha, so the method returns false and builds no shape.
                falha = true;
            }
            if (!falha)
            {
                // Only one builder runs: points from every layer go out if the last layer was
                // Point, and the line list if it was Dash or AB.
                if (tipoFlag == FlagType.Point)
                {
                    CriaShapePontos_FLAGS(l, infoLayer, coordsPonto, worker, e);
                }
                else if (tipoFlag == FlagType.Dash | tipoFlag == FlagType.AB)
                {
                    CriaShapeLinha_FLAGS(l, infoLayer, coordsLinha, worker, e);
                }

                return true;
            }
            return false;
        }

        /// <summary>
        /// Reads the stream's curved track lines. Each point of each curve is shifted by the
        /// curve's reference point and stored with the curve slope as Z. Every point goes to the
        /// line list; only points whose slope is 1 or rounds to 1 also go to the point list. The
        /// rdbPonto and rdbLinha radio buttons decide which list is built. Returns false when the
        /// stream has no curves, on cancellation or on an exception.
        /// </summary>
        private bool PercorreCTL(IFieldImportExportStream stream, int l, System.ComponentModel.BackgroundWorker worker, System.ComponentModel.DoWorkEventArgs e)
        {
            List<Coordinate> coords = new List<Coordinate>();
            List<Coordinate> lines = new List<Coordinate>();
            bool falha = false;
            int qtCurvas = 0;
            try
            {
                var curvedTracks = stream.CurvedTrackLines;
                // With no curves, falha makes the method return false without calling a shape
                // builder.
                if (curvedTracks.Count == 0)
                {
                    falha = true;
                }
                foreach (ICurvedTrackLine curve in curvedTracks)
                {
                    if (worker.CancellationPending)
                    {
                        e.Cancel = true;
                        return false;
                    }


                    qtCurvas += 1;

                    // The reference point's latitude and longitude are added to each shape point
                    // below.
                    var LatAB = curve.RefPoint.Latitude.SourceValue;
                    var LonAB = curve.RefPoint.Longitude.SourceValue;

                    try
                    {
                        // The spatial layer has to be imported before ShapeLayer is read. A curve
                        // whose import throws is added to QtCorrompidos and skipped, and the other
                        // curves are still read.
                        curve.ImportSpatialLayer();
                    }
                    catch
                    {
                        QtCorrompidos += 1;
                        continue;
                    }

                    var test = curve.SpatialLayer;

                    // vai para a thread de UI
                    pbrImport.Invoke((MethodInvoker)delegate ()
                    {
                        pbrImport.Minimum = 0;
                        // The bar maximum is reset for each curve to its shape count.
                        pbrImport.Maximum = (int)curve.ShapeLayer.ShapeCount;
                    });

                    ISpatialShapeLayer ssl = curve.ShapeLayer;
                    ssl.ResetShapeCursor();

                    while (ssl.MoveToNextShape())
                    {
                        if (worker.CancellationPending)
                        {
                            e.Cancel = true;
                            return false;
                        }

                        // As with flags, the shape's CurrentPart is read directly, without a part
                        // cursor.
                        IPart ip = ssl.CurrentShape.CurrentPart;
                        ip.ResetPointCursor();
                        while (ip.MoveToNextPoint())
                        {
                            if (worker.CancellationPending)
                            {
                                e.Cancel = true;
                                return false;
                            }

                            var lat = ip.CurrentPoint.X.SourceValue;
                            var lon = ip.CurrentPoint.Y.SourceValue;
                            var slope = curve.Slope.Value;

                            // The point's X is added to the reference longitude and its Y to the
                            // reference latitude: with a reference of latitude -22.5 and longitude
                            // -47.3, X 0.001 and Y 0.002 give (-47.299, -22.498).
                            lines.Add(new Coordinate(lat + LonAB, lon + LatAB, slope));
                            // Math.Round rounds halves to even, so slopes from 0.51 to 1.5 count
                            // as 1, while 0.5 rounds to 0 and is left out.
                            if (slope == 1 | Math.Round(slope) == 1)
                            {
                                coords.Add(new Coordinate(lat + LonAB, lon + LatAB, slope));
                            }
                        }

                        // vai para a thread de UI
                        pbrImport.Invoke((MethodInvoker)delegate ()
                        {
                            pbrImport.Increment(1);
                            double percent = (100.0 / pbrImport.Maximum) * pbrImport.Value;
                            pbrImport.CreateGraphics().DrawString(I18n.TXT("@JD_IMP_pbrImport_ADA") + " (" + percent.ToString("#") + "%)", new Font("Arial", (float)10.25, FontStyle.Bold), Brushes.Red, new PointF(pbrImport.Width / 2 - 130, pbrImport.Height / 2 - 8));
                        });
                    }
                }
            }
            catch
            {
                falha = true;
            }

            if (!falha)
            {
                // The radio buttons decide the output. If neither is checked, no shape is built
                // but the method still returns true.
                if (rdbPonto.Checked == true)
                {
                    CriaShapePontos_CTL(
                        l,
                        stream.Field.Name,
                        stream.Field.Farm.Name,
                        stream.Field.Farm.Client.Name,
                        coords,
                        worker,
                        e
                    );
                }
                else if (rdbLinha.Checked == true)
                {
                    CriaShapeLinha_CTL(
                        l,
                        stream.Field.Name,
                        stream.Field.Farm.Name,
                        stream.Field.Farm.Client.Name,
                        lines,
                        worker,
                        e
                    );
                }
                return true;
            }
            return false;
        }

        /// <summary>
        /// Does the same work as PercorreCTL for the stream's AB curves, with each curve's A point
        /// as the offset. There is no empty-collection check, so a stream without AB curves passes
        /// empty lists to the selected builder and returns true.
        /// </summary>
        private bool PercorreABCurve(IFieldABCurveStream stream, int l, System.ComponentModel.BackgroundWorker worker, System.ComponentModel.DoWorkEventArgs e)
        {
            List<Coordinate> coords = new List<Coordinate>();
            List<Coordinate> lines = new List<Coordinate>();
            bool falha = false;
			int qtCurvas = 0;
            try
            {
                foreach (IABCurve curve in stream.ABCurves)
                {
                    if (worker.CancellationPending)
                    {
                        e.Cancel = true;
                        return false;
                    }

					qtCurvas += 1;
                    // The A point's latitude and longitude are the offset added to each shape
                    // point, in the same crossed way as the curved track reference point: X plus
                    // longitude, Y plus latitude.
                    var LatAB = curve.APoint.Latitude.SourceValue;
                    var LonAB = curve.APoint.Longitude.SourceValue;

                    try
                    {
                        // A curve whose spatial layer fails to import is counted in QtCorrompidos
                        // and skipped.
                        curve.ImportSpatialLayer();
                    }
                    catch
                    {
                        QtCorrompidos += 1;
                        continue;
                    }
                    var test = curve.SpatialLayer;

                    // vai para a thread de UI
                    pbrImport.Invoke((MethodInvoker)delegate ()
                    {
                        pbrImport.Minimum = 0;
                        pbrImport.Maximum = (int)curve.ShapeLayer.ShapeCount;
                    });

                    ISpatialShapeLayer ssl = curve.ShapeLayer;
                    ssl.ResetShapeCursor();

                    while (ssl.MoveToNextShape())
                    {
                        if (worker.CancellationPending)
                        {
                            e.Cancel = true;
                            return false;
                        }

                        IPart ip = ssl.CurrentShape.CurrentPart;
                        ip.ResetPointCursor();
                        while (ip.MoveToNextPoint())
                        {
                            if (worker.CancellationPending)
                            {
                                e.Cancel = true;
                                return false;
                            }

                            var lat = ip.CurrentPoint.X.SourceValue;
                            var lon = ip.CurrentPoint.Y.SourceValue;
                            var slope = curve.Slope.Value;

                            lines.Add(new Coordinate(lat + LonAB, lon + LatAB, slope));

                            // Only points whose slope is 1 or rounds to 1 go into the point
                            // output; the line output keeps them all.
                            if (slope == 1 | Math.Round(slope) == 1)
                            {
                                coords.Add(new Coordinate(lat + LonAB, lon + LatAB, slope));
                            }
                        }

                        // vai para a thread de UI
                        pbrImport.Invoke((MethodInvoker)delegate ()
                        {
                            pbrImport.Increment(1);
                            double percent = (100.0 / pbrImport.Maximum) * pbrImport.Value;
                            pbrImport.CreateGraphics().DrawString(I18n.TXT("@JD_IMP_Lendo Vértices - Curvas AB") + " (" + percent.ToString("#") + "%)", new Font("Arial", (float)10.25, FontStyle.Bold), Brushes.Red, new PointF(pbrImport.Width / 2 - 130, pbrImport.Height / 2 - 8));
                        });
                    }
                }
            }
            catch
            {
                falha = true;
            }

            if (!falha)
            {
                // The same radio button choice applies as for curved tracks, and success is
                // reported even when neither is checked.
                if (rdbPonto.Checked == true)
                {
                    CriaShapePontos_CTL(
                        l,
                        stream.Field.Name,
                        stream.Field.Farm.Name,
                        stream.Field.Farm.Client.Name,
                        coords,
                        worker,
                        e
                    );
                }
                else if (rdbLinha.Checked == true)
                {
                    CriaShapeLinha_CTL(
                        l,
                        stream.Field.Name,
                        stream.Field.Farm.Name,
                        stream.Field.Farm.Client.Name,
                        lines,
                        worker,
                        e
                    );
                }
                return true;

            }
            return false;

        }
    }
}
