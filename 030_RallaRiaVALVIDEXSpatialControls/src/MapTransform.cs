/*
 * Maps between world coordinates in the projection's unit and pixel coordinates of a screen
 * rectangle, using one uniform scale that centers the target world extent and fits it inside the
 * rectangle. ComputeTransformScaleAndViewableExtent derives the world center, the screen center,
 * the scale and the viewable world extent, and the conversion methods read those cached values.
 * Setting ScreenExtent or calling Recompute runs that derivation, and the zoom methods run it too,
 * while the pan methods only move the extents. ProjectionView must be set before the unit setters
 * or a computation run, since they read its UomProjection.
 */
using RallaRia.UnitSystem;
using RallaRia.VALVIDEX.SpatialTools;
using RallaRia.VALVIDEX.SpatialTools.Interfaces;
using System.Drawing;
using RallaRia.VALVIDEX.SpatialControls;


namespace RallaRia.VALVIDEX.SpatialControls
{
    public class MapTransform
    {
        /// <summary>
        /// The extent the user asked to see. Zoom and pan edit it in place, and the scale is
        /// derived from it.
        /// </summary>
        private ISpatialExtent _targetWorldExtent = new DefSpatialExtent();
        /// <summary>
        /// The world area that the whole screen rectangle covers. When the aspect ratios differ it
        /// is wider or taller than the target extent.
        /// </summary>
        private ISpatialExtent _viewableWorldExtent = new DefSpatialExtent();
        private SpatialProjection _projectionView;
        private UnitOfMeasure _uomView;
        private Rectangle _screenExtent;
        /// <summary>
        /// Pixels per world unit. Like the cached centers below, it stays 0 until the first
        /// computation.
        /// </summary>
        private double _scale;
        private double _xCenterWorld;
        private double _yCenterWorld;
        private Point _centerScreen;
        /// <summary>
        /// Multiplies the width-based scale candidate. It is assigned only here and in Clone, so it
        /// stays 1.0.
        /// </summary>
        private double _aspectRationYPerX = 1.0;
        public ISpatialExtent TargetWorldExtent
        {
            get
            {
                return _targetWorldExtent;
            }
            set
            {
                // When the projection has no unit yet, the unit is taken from the new extent.
                if ((null == _projectionView.UomProjection) && (!value.IsNull()))
                {
                    _projectionView.UomProjection = value.North.TargetUnitOfMeasure;
                }                
                _targetWorldExtent = value;
            }
        }
        public ISpatialExtent ViewableWorldExtent
        {
            get
            {
                return _viewableWorldExtent;
            }
        }
        public Rectangle ScreenExtent
        {
            get
            {
                return _screenExtent;
            }
            set
            {
                _screenExtent = value;
                ComputeTransformScaleAndViewableExtent();
            }
        }

        public RallaRia.UnitSystem.UnitOfMeasure UomView
        {
            get
            {
                return _uomView;
            }
            set
            {
                // The unit is also written into the projection, because the computation and the
                // conversions read only the projection's unit. The projection must not be null
                // here.
                _projectionView.UomProjection = value;
                _uomView = value;
            }
        }
        public SpatialProjection ProjectionView
        {
            get
            {
                return _projectionView;
            }
            set
            {
                // A null projection is stored but leaves UomView as it was. A non-null projection
                // also makes its unit the view unit.
                _projectionView = value;
                if (null != _projectionView)
                {
                    _uomView = _projectionView.UomProjection;
                }
            }
        }
        private void ComputeTransformScaleAndViewableExtent()
        {
            // While the target extent is null this does nothing, and the previous scale and
            // viewable extent stay in place. Each edge is read in the projection's unit through
            // TargetUnitOfMeasure and TargetValue.
            if (!_targetWorldExtent.IsNull())
            {
                INumber Width = _targetWorldExtent.Width;
                Width.TargetUnitOfMeasure = _projectionView.UomProjection;
                INumber Height = _targetWorldExtent.Height;
                Height.TargetUnitOfMeasure = _projectionView.UomProjection;
                INumber East = _targetWorldExtent.East;
                East.TargetUnitOfMeasure = _projectionView.UomProjection;
                INumber West = _targetWorldExtent.West;
                West.TargetUnitOfMeasure = _projectionView.UomProjection;
                INumber North = _targetWorldExtent.North;
                North.TargetUnitOfMeasure = _projectionView.UomProjection;
                INumber South = _targetWorldExtent.South;
                South.TargetUnitOfMeasure = _projectionView.UomProjection;

                _xCenterWorld = (East.TargetValue + West.TargetValue) / 2;
                _yCenterWorld = (North.TargetValue + South.TargetValue) / 2;

                // The center uses integer division, so a rectangle spanning 0 to 375 gets center X
                // 187.
                _centerScreen = new Point((_screenExtent.Left + _screenExtent.Right) / 2,
                    (_screenExtent.Top + _screenExtent.Bottom) / 2);



                // These are two candidate scales in pixels per world unit: one fits the target
                // width to the screen width, the other fits the target height to the screen
                // height.
                double wScale = _screenExtent.Width / Width.TargetValue * _aspectRationYPerX;
                double hScale = _screenExtent.Height / Height.TargetValue;

                // The width scale is kept only if the target height still fits at that scale;
                // otherwise the height scale is used. Either way the smaller scale wins and the
                // whole target stays visible. Example: a 400 by 200 screen and a 100 by 100 target
                // give wScale 4 and hScale 2; 100*4 exceeds 200, so the scale is 2.
                if ((Height.TargetValue * wScale) > _screenExtent.Height)
                {
                    _scale = hScale;
                }
                else
                {
                    _scale = wScale;
                }

                // The screen edges are mapped back to world coordinates, and the top edge gives
                // North because screen Y grows downward. Continuing the example with screen center
                // (200, 100), North and South lie 50 above and below the world center and East and
                // West lie 100 to each side, so the viewable extent is 200 by 100.
                _viewableWorldExtent = new DefSpatialExtent();
                _viewableWorldExtent.Set(
                    new BaseNumber(-(_screenExtent.Top - _centerScreen.Y) / _scale + _yCenterWorld, _projectionView.UomProjection),
                    new BaseNumber(-(_screenExtent.Bottom - _centerScreen.Y) / _scale + _yCenterWorld, _projectionView.UomProjection),
                    new BaseNumber((_screenExtent.Right - _centerScreen.X) / _scale + _xCenterWorld, _projectionView.UomProjection),
                    new BaseNumber((_screenExtent.Left - _centerScreen.X) / _scale + _xCenterWorld, _projectionView.UomProjection));
            }
        }
        /// <summary>
        /// Keeps the center and sets each half-size to size*(1+factor)/2. Example: width 100 with
        /// factor 0.1 becomes 110. A factor of 0 keeps the extent, and a negative factor shrinks
        /// it.
        /// </summary>
        public void ZoomOutBy(double factor)
        {
            if (!_targetWorldExtent.IsNull())
            {
                INumber deltaX = _targetWorldExtent.Width * (1.0 + factor) / 2.0;
                INumber deltaY = _targetWorldExtent.Height * (1.0 + factor) / 2.0;
                INumber CenterX = (_targetWorldExtent.West + _targetWorldExtent.East) / 2.0;
                INumber CenterY = (_targetWorldExtent.South + _targetWorldExtent.North) / 2.0;
                // AddInPlace and SubtractInPlace change the number they are called on, so each
                // edge gets its own BaseNumber built from the center's source value and unit.
                INumber North = new BaseNumber(CenterY.SourceValue, CenterY.SourceUnitOfMeasure);
                North.AddInPlace(deltaY);
                INumber South = new BaseNumber(CenterY.SourceValue, CenterY.SourceUnitOfMeasure);
                South.SubtractInPlace(deltaY);

                INumber East = new BaseNumber(CenterX.SourceValue, CenterX.SourceUnitOfMeasure);
                East.AddInPlace(deltaX);
                INumber West = new BaseNumber(CenterX.SourceValue, CenterX.SourceUnitOfMeasure);
                West.SubtractInPlace(deltaX);
                // Unlike the pan methods, zooming recomputes the scale and viewable extent at
                // once.
                _targetWorldExtent.Set(North, South, East, West);
                ComputeTransformScaleAndViewableExtent();
            }
        }
        public void ZoomInBy(double factor)
        {
            // The factor is converted so the same formula divides the size by (1+factor). Example:
            // factor 1 gives half-size size*0.5/2, so width 100 becomes 50. A factor of -1 divides by zero.
            factor = 1.0 / (1.0 + factor) - 1.0;
            if (!_targetWorldExtent.IsNull())
            {
                // From here on the body matches ZoomOutBy's.
                INumber deltaX = _targetWorldExtent.Width * (1.0 + factor) / 2.0;
                INumber deltaY = _targetWorldExtent.Height * (1.0 + factor) / 2.0;
                INumber CenterX = (_targetWorldExtent.West + _targetWorldExtent.East) / 2.0;
                INumber CenterY = (_targetWorldExtent.South + _targetWorldExtent.North) / 2.0;
                INumber North = new BaseNumber(CenterY.SourceValue, CenterY.SourceUnitOfMeasure);
                North.AddInPlace(deltaY);
                INumber South = new BaseNumber(CenterY.SourceValue, CenterY.SourceUnitOfMeasure);
                South.SubtractInPlace(deltaY);

                INumber East = new BaseNumber(CenterX.SourceValue, CenterX.SourceUnitOfMeasure);
                East.AddInPlace(deltaX);
                INumber West = new BaseNumber(CenterX.SourceValue, CenterX.SourceUnitOfMeasure);
                West.SubtractInPlace(deltaX);
                _targetWorldExtent.Set(North, South, East, West);
                ComputeTransformScaleAndViewableExtent();
            }
        }
        /// <summary>
        /// Moves both extents north by factor times the target height; for example, factor 0.25
        /// with height 100 adds 25 to North and South. The cached centers and scale are left alone,
        /// so WorldToScreen follows the move only after the next computation. The viewer control
        /// triggers that computation on every paint by setting ScreenExtent.
        /// </summary>
        public void PanUpBy(double factor)
        {
            if (!_viewableWorldExtent.IsNull())
            {
                INumber delta = _targetWorldExtent.Height * factor;
                _viewableWorldExtent.North.AddInPlace(delta);
                _viewableWorldExtent.South.AddInPlace(delta);
                _targetWorldExtent.North.AddInPlace(delta);
                _targetWorldExtent.South.AddInPlace(delta);
            }
        }
        /// <summary>
        /// Same as PanUpBy with the sign of the step reversed.
        /// </summary>
        public void PanDownBy(double factor)
        {
            if (!_viewableWorldExtent.IsNull())
            {
                INumber delta = _targetWorldExtent.Height * -factor;
                _viewableWorldExtent.North.AddInPlace(delta);
                _viewableWorldExtent.South.AddInPlace(delta);
                _targetWorldExtent.North.AddInPlace(delta);
                _targetWorldExtent.South.AddInPlace(delta);
            }
        }
        /// <summary>
        /// The step is a fraction of the viewable width, whereas the vertical pans use the target
        /// height. Both extents must be non-null.
        /// </summary>
        public void PanRightBy(double factor)
        {
            if (!_viewableWorldExtent.IsNull() && (!_targetWorldExtent.IsNull()))
            {
                INumber delta = _viewableWorldExtent.Width * factor;
                _viewableWorldExtent.East.AddInPlace(delta);
                _viewableWorldExtent.West.AddInPlace(delta);
                _targetWorldExtent.East.AddInPlace(delta);
                _targetWorldExtent.West.AddInPlace(delta);
            }
        }
        public void PanLeftBy(double factor)
        {
            if (!_viewableWorldExtent.IsNull() && (!_targetWorldExtent.IsNull()))
            {
                INumber delta = _viewableWorldExtent.Width * -factor;
                _viewableWorldExtent.East.AddInPlace(delta);
                _viewableWorldExtent.West.AddInPlace(delta);
                _targetWorldExtent.East.AddInPlace(delta);
                _targetWorldExtent.West.AddInPlace(delta);
            }
        }        
        /// <summary>
        /// The Y difference is negated because screen Y grows downward. Example: world center (10,
        /// 20), screen center (200, 100) and scale 2 map world (15, 25) to (210, 90). The cast to
        /// int truncates toward zero before the screen center is added.
        /// </summary>
        public Point WorldToScreen(IPoint pointWorld)
        {
            INumber X = pointWorld.X;
            X.TargetUnitOfMeasure = _projectionView.UomProjection;
            INumber Y = pointWorld.Y;
            Y.TargetUnitOfMeasure = _projectionView.UomProjection;
            return new Point(
                (int)((X.TargetValue - _xCenterWorld) * _scale) + _centerScreen.X,
                (int)(-((Y.TargetValue - _yCenterWorld) * _scale)) + _centerScreen.Y);
        }
        /// <summary>
        /// The rectangle's top edge is computed from North, so for a positive scale its Y is the
        /// top edge and the height runs down the screen.
        /// </summary>
        public Rectangle WorldToScreen(ISpatialExtent extentWorld)
        {
            INumber Height = extentWorld.Height;
            INumber YDown = extentWorld.North;
            INumber Width=extentWorld.Width;
            // The left edge of the rectangle comes from West, held in XRight.
            INumber XRight = extentWorld.West;
            Height.TargetUnitOfMeasure = _projectionView.UomProjection;
            YDown.TargetUnitOfMeasure = _projectionView.UomProjection;
            Width.TargetUnitOfMeasure = _projectionView.UomProjection;
            XRight.TargetUnitOfMeasure = _projectionView.UomProjection;
            return new Rectangle(
                (int)((XRight.TargetValue - _xCenterWorld) * _scale) + _centerScreen.X,
                (int)(-((YDown.TargetValue - _yCenterWorld) * _scale)) + _centerScreen.Y,
                (int)(Width.TargetValue * _scale),
                (int)(Height.TargetValue * _scale));
        }
        /// <summary>
        /// This is the inverse of the point WorldToScreen, without truncation. With the values
        /// above, pixel (210, 90) returns (15, 25) in the projection's unit.
        /// </summary>
        public IPoint ScreenToWorld(Point pointScreen)
        {
            return new DefPointStandAlone(new BaseNumber(
                (pointScreen.X - _centerScreen.X) / _scale + _xCenterWorld, _projectionView.UomProjection),
                new BaseNumber(-(pointScreen.Y - _centerScreen.Y) / _scale + _yCenterWorld, _projectionView.UomProjection));
        }
        /// <summary>
        /// Applies the same edge mapping as the viewable extent computation to any rectangle. A
        /// rectangle with zero height gives equal North and South.
        /// </summary>
        public ISpatialExtent ScreenToWorld(Rectangle extentScreen)
        {
            DefSpatialExtent dse = new DefSpatialExtent();
            dse.Set(
                new BaseNumber(-(extentScreen.Top - _centerScreen.Y) / _scale + _yCenterWorld, _projectionView.UomProjection),
                new BaseNumber(-(extentScreen.Bottom - _centerScreen.Y) / _scale + _yCenterWorld, _projectionView.UomProjection),
                new BaseNumber((extentScreen.Right - _centerScreen.X) / _scale + _xCenterWorld, _projectionView.UomProjection),
                new BaseNumber((extentScreen.Left - _centerScreen.X) / _scale + _xCenterWorld, _projectionView.UomProjection));
            return dse;
        }
        /// <summary>
        /// Lets callers recompute after editing TargetWorldExtent in place, which bypasses every
        /// setter.
        /// </summary>
        public void Recompute()
        {
            ComputeTransformScaleAndViewableExtent();
        }
        /// <summary>
        /// Numbers and the screen rectangle are copied, and new extent objects are built from the
        /// current ones through the DefSpatialExtent constructor. The projection object is shared,
        /// so writing its UomProjection through one transform affects both.
        /// </summary>
        public MapTransform Clone()
        {
            MapTransform mapTransform = new MapTransform();
            mapTransform._aspectRationYPerX = _aspectRationYPerX;
            mapTransform._centerScreen = new Point(_centerScreen.X, _centerScreen.Y);
            mapTransform._projectionView = _projectionView;
            mapTransform._scale = _scale;
            mapTransform._screenExtent = new Rectangle(_screenExtent.Location, _screenExtent.Size);
            mapTransform._targetWorldExtent = new RallaRia.VALVIDEX.SpatialTools.DefSpatialExtent(_targetWorldExtent);
            mapTransform._uomView = _uomView;
            mapTransform._viewableWorldExtent = new RallaRia.VALVIDEX.SpatialTools.DefSpatialExtent(_viewableWorldExtent);
            mapTransform._xCenterWorld = _xCenterWorld;
            mapTransform._yCenterWorld = _yCenterWorld;
            return mapTransform;
        }
    }
}
