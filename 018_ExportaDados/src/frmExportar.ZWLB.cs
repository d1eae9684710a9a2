#if VS2013
using Microsoft.CSharp.RuntimeBinder;
#else
using ExportaDados.ModelsImpl;
using RallaRia.RepresentationSystem.DefinedTypes;
#endif
using AGK_Translation_Loader;
using DotSpatial.Data;
using DotSpatial.Projections;
using DotSpatial.Topology;
using ExportaDados.Forms;
using RallaRia.VALVIDEX.Models.RCD;
using RallaRia.VALVIDEX.Models.RCD.Enums;
using RallaRia.VALVIDEX.Models.RCD.Setup;
using RallaRia.VALVIDEX.Models.RCD.Spatial;
using RallaRia.VALVIDEX.Models.RCD.Spatial.Extensions;
using RallaRia.VALVIDEX.SpatialTools.DotSpatial;
using RallaRia.RepresentationSystem;
using Ookii.Dialogs.WinForms;
using System.IO.Compression;
using System.Linq.Expressions;
using System.Runtime.CompilerServices;
using System.Windows.Forms;

namespace ExportaDados
{
    public partial class frmExportar : Form
    {
        #region IZWLB
        private class ZWLB
        {
            public DotSpatial.Data.Feature objeto;

            public DotSpatial.Topology.Coordinate P1;

            public DotSpatial.Topology.Coordinate P2;

            public int posicao;

            public int posicao2;

            public double distancia;

            public ZWLB(DotSpatial.Data.Feature feat, double distance, int pos, int pos2)
            {
                objeto = feat;
                distancia = distance;
                posicao = pos;
                posicao2 = pos2;
            }

            public ZWLB(DotSpatial.Data.Feature feat, double distance, int pos, int pos2, DotSpatial.Topology.Coordinate p1, DotSpatial.Topology.Coordinate p2)
            {
                objeto = feat;
                distancia = distance;
                posicao = pos;
                posicao2 = pos2;
                P1 = p1;
                P2 = p2;
            }
        }
        #endregion

    }
}
