/*
 * Merges a set of polygon features into one coordinate ring by joining them with zero-width
 * bridges. PolygonsUnion seeds the ring with the first feature's vertices. It then repeatedly
 * picks the remaining feature whose vertex lies nearest a ring vertex, found through ClosestPoint,
 * and prefers joins whose short test line does not cross the unioned outline. The chosen feature's
 * ring is spliced in at the two nearest vertices, so the join runs out to the added ring and back
 * along the same gap. When VELBEVO_EXPORT.authorized is false the method returns null without
 * computing anything.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Teltano.FieldData;
using DotSpatial.Data;
using DotSpatial.Topology;

namespace Teltano.WELVEDEX
{
    class ZeroWidthLandBridge        
    {
        public static List<Coordinate> PolygonsUnion(IFeatureSet fsAuxBound)
        {
            if (!VELBEVO_EXPORT.authorized)
            {
                return null;
            }
            // Distance used to nudge the two endpoints of each test line in opposite directions
            // before the intersection check.
            double offset = 0.0000009;
            FeatureSet finalResults = new FeatureSet(FeatureType.Polygon);

            // The union of all input shapes is computed once, and only its first feature serves as
            // the outline that every candidate test line is checked against.
            IFeatureSet fsUnionBound = fsAuxBound.UnionShapes(ShapeRelateType.Contains);
            List<Coordinate> finalPolygon = new List<Coordinate>();
            try
            {
                if (fsAuxBound.Features.Count > 0)
                {
                    // ToList makes a working copy, so removing merged features never changes the
                    // input feature set.
                    List<IFeature> polygons = fsAuxBound.Features.ToList();
                    while (polygons.Count > 0)
                    {
                        List<ZWLB> lzwlb = new List<ZWLB>();
                        List<ZWLB> lzwlb_extra = new List<ZWLB>();
                        // The ring is empty only on the first pass; the first feature becomes the
                        // seed and leaves the working list.
                        if (finalPolygon.Count == 0)
                        {
                            finalPolygon.AddRange(polygons[0].Coordinates);
                            polygons.RemoveAt(0);
                        }
                        foreach (Feature pol in polygons)
                        {
                            int closestPoint = -1;
                            int closestPoint2 = -1;
                            int closestPointOriginal = -1;
                            double closestDistance = 999999999;

                            double distancia = 999999999;
                            Coordinate original = null;
                            Coordinate closest = null;
                            if (finalPolygon.Count > 0)
                            {
                                // Every vertex of the candidate is compared against all ring
                                // vertices. Because of the strict < test, ties keep the earliest
                                // vertex. The outcome is the candidate's vertex index, its nearest
                                // ring index and the distance between them.
                                for (int i = 0; i < pol.Coordinates.Count; i++)
                                {
                                    Coordinate coord = pol.Coordinates[i];
                                    Teltano.FieldData.Point point = new Teltano.FieldData.Point(coord.X, coord.Y);
                                    closestPoint = ClosestPoint(coord, finalPolygon,out distancia);
                                    if (distancia < closestDistance)
                                    {
                                        closestDistance = distancia;
                                        closestPoint2 = closestPoint;
                                        original = coord;
                                        closestPointOriginal = i;
                                    }
                                }
                                closest = finalPolygon[closestPoint2];
                            }
                            if (closest != null && original != null)
                            {
                                //Calcula um angulo ±90 do segmento
                                double angle = Teltano.FieldData.PointExtension.Angle(new Teltano.FieldData.Point(closest.X,closest.Y), new Teltano.FieldData.Point(original.X, original.Y));
                                //Calcula offsets para ±90 do ângulo
                                Teltano.FieldData.Point p1 = Teltano.FieldData.PointExtension.CalculateCoordinate(angle, offset);
                                //Constrói coordenadas ±90 para o local mais próximo da distância final
                                Coordinate c1 = new Coordinate(closest.X + p1.X, closest.Y + p1.Y);
                                //Calcula offsets para ±90 do ângulo
                                Teltano.FieldData.Point p2 = Teltano.FieldData.PointExtension.CalculateCoordinate(angle, -offset);
                                //Constrói coordenadas ±90 para o local mais próximo da distância final
                                Coordinate c2 = new Coordinate(original.X + p2.X, original.Y + p2.Y);
                                // A candidate whose offset test line does not intersect the first
                                // union feature goes to the preferred list; otherwise it is kept
                                // as a fallback.
                                if(!new Feature(new LineString(new List<Coordinate>() { c1, c2 })).Intersects(fsUnionBound.Features[0]))
                                {
                                    lzwlb.Add(new ZWLB(pol, closestDistance, closestPoint2, closestPointOriginal));
                                }
                                else
                                {   //Store all possibilities in case there are no valid options
                                    lzwlb_extra.Add(new ZWLB(pol, closestDistance, closestPoint2, closestPointOriginal));
                                }


                            }
                        }
                        // If every candidate's test line crosses the outline, the fallbacks are
                        // used so that a feature is still merged on this pass.
                        if(lzwlb.Count == 0)
                        {
                            lzwlb = lzwlb_extra;
                        }
                        if (lzwlb.Count > 1)
                        {
                            // Sorting ascending by distance puts the nearest join first; OrderBy
                            // is stable, so equal distances keep the order of the working list.
                            lzwlb = lzwlb.OrderBy(x => x.distancia).ToList();
                        }
                        if (lzwlb.Count > 0)
                        {
                            var valor = lzwlb.First();
                            Feature f = valor.objeto;
                            int pos = valor.posicao;
                            int pos2 = valor.posicao2;
                            if (pos >= 0)
                            {
                                // The ring is rotated to start and end at vertex pos. For
                                // [A,B,C,D,A] and pos 2, lPolygon is [C,D,A] and rPolygon is
                                // [A,B,C]. Dropping the shared A gives [C,D,A,B,C].
                                List<Coordinate> lPolygon = finalPolygon.GetRange(pos, finalPolygon.Count - pos);
                                List<Coordinate> rPolygon = finalPolygon.GetRange(0, pos+1);
                                // The repeated vertex comes from the closed ring storing its first
                                // vertex again at the end.
                                if (lPolygon[lPolygon.Count - 1] == rPolygon[0])
                                {
                                    lPolygon.RemoveAt(lPolygon.Count - 1);
                                }
                                List<Coordinate> origPoly = new List<Coordinate>();
                                origPoly.AddRange(f.Coordinates);
                                // The added ring is rotated the same way but starts from index 1,
                                // because index 0 repeats the last vertex. For [P,Q,R,P] and pos2
                                // 1, addedPolyL is [Q,R,P] and addedPolyR is [Q]. The ring then
                                // becomes [C,D,A,B,C,Q,R,P,Q], with C and Q linked by the bridge.
                                List<Coordinate> addedPolyL = origPoly.GetRange(pos2, origPoly.Count - pos2);
                                List<Coordinate> addedPolyR = origPoly.GetRange(1, pos2);
                                finalPolygon.Clear();
                                finalPolygon.AddRange(lPolygon);
                                finalPolygon.AddRange(rPolygon);
                                finalPolygon.AddRange(addedPolyL);
                                finalPolygon.AddRange(addedPolyR);


                            }
                            else
                            {
                                finalPolygon.AddRange(f.Coordinates);
                            }
                            polygons.Remove(f);//tem que remover o objeto, se remover o indice o método traz o objeto que for da posição
                        }
                        
                    }
                }
            }
            catch(Exception ex)
            {
                // throw; rethrows the caught exception with its original stack trace.
                throw;
            }
            return finalPolygon;
        }

        //Encontra o ponto mais próximo
        public static int ClosestPoint(Coordinate ponto, List<Coordinate> LCoords,out double distancia)
        {
            double coordx = ponto.X;
            double coordy = ponto.Y;

            // The index of the nearest coordinate is found by straight-line distance over X and Y,
            // and that distance is returned in distancia. An empty list yields -1, and distancia
            // keeps its large initial value. Only a strictly smaller distance replaces the best,
            // so the first of several equally near points wins.
            int closestPoint = -1; //resultado
            double closestDistance = 999999999; //resultado

            distancia = 9999999999;
            //Procura o ponto mais proximo da distância final
            for (int i = 0; i < LCoords.Count; i++)
            {
                Coordinate coord = LCoords[i];
                double coord_x = coord.X;
                double coord_y = coord.Y;
                //calculo da distancia
                double dist = Math.Sqrt(Math.Pow((coord_x - coordx), 2) + Math.Pow((coord_y - coordy), 2));
                //se for menor que a distancia atual
                if (dist < closestDistance)
                {
                    //armazena os dados
                    closestDistance = dist;
                    closestPoint = i;
                    distancia = dist;
                }
            }
            return closestPoint;
        }
    }
}
