/*
 * Holds the line, polygon and point styles for a layer and draws a shape layer by giving each part
 * to the style that matches the layer's type. The constructor fills all three with default styles
 * and the setters reject null, so Render and ReleaseResources use them without checks.
 */
using System;
using System.Drawing;
using RallaRia.VALVIDEX.SpatialTools.Interfaces;

namespace RallaRia.VALVIDEX.SpatialControls
{
	public class SpatialViewItemDisplayProperties 
	{
		#region Fields (3) 

		private ILineStyle _lineStyle;
		private IPolygonStyle _polygonStyle;
		private IPointStyle _pointStyle;
		
		#endregion Fields 

		#region Constructors (1) 

		public SpatialViewItemDisplayProperties()
		{
			_lineStyle = new LineStyle();
			_polygonStyle = new PolygonStyle();
			_pointStyle = new CirclePointStyle();
		}
		#endregion Constructors 
		#region Properties (3) 

		public ILineStyle LineStyle
		{
			get
			{
				return _lineStyle;
			}
			set
			{
				if( value == null)
				{
					throw new ArgumentNullException("LineStyle", "cannto be null!");
				}
				this._lineStyle = value;
			}
		}
		
		public IPolygonStyle PolygonStyle
		{
			get
			{
				return _polygonStyle;
			}
			set
			{
				if( value == null)
				{
					throw new ArgumentNullException("PolygonStyle", "cannto be null!");
				}
				this._polygonStyle = value;
			}
		}
		
		public IPointStyle PointStyle
		{
			get
			{
				return _pointStyle;
			}
			set
			{
				if( value == null)
				{
					throw new ArgumentNullException("PointStyle", "cannto be null!");
				}
				this._pointStyle = value;
			}
		}
		#endregion Properties 

		#region Methods (2) 

		// Public Methods (2) 

		public void ReleaseResources()
		{
			// Releases the three styles in turn; an exception from one leaves the later ones
			// unreleased.
			this._lineStyle.ReleaseResources();
			this._pointStyle.ReleaseResources();
			this._polygonStyle.ReleaseResources();
		}

		public void Render(System.Drawing.Graphics graphics, MapTransform mapTransform, ISpatialLayer spatialLayer)
		{
			// A null layer or one that is not an ISpatialShapeLayer draws nothing; each case
			// resets the shape cursor first so every pass starts from the first shape.
			if (spatialLayer != null)
			{
				if (spatialLayer is ISpatialShapeLayer)
				{
					ISpatialShapeLayer spatialShapeLayer = (ISpatialShapeLayer)spatialLayer;

					switch (spatialShapeLayer.ShapeLayerType)
					{
						case SpatialShapeLayerType.Point:
							spatialShapeLayer.ResetShapeCursor();
							while (spatialShapeLayer.MoveToNextShape())
							{
								IShape pointShape = spatialShapeLayer.CurrentShape;
								pointShape.ResetPartCursor();
								while (pointShape.MoveToNextPart())
								{
									IPart part = pointShape.CurrentPart;
									// The whole part, not single points, is passed to the point
									// style.
									this.PointStyle.Render(graphics, mapTransform, part);
								}
							}
							break;

						case SpatialShapeLayerType.Line:
							spatialShapeLayer.ResetShapeCursor();
							while (spatialShapeLayer.MoveToNextShape())
							{
								IShape shape = spatialShapeLayer.CurrentShape;
								shape.ResetPartCursor();
								while (shape.MoveToNextPart())
								{
									IPart part = shape.CurrentPart;
									this.LineStyle.Render(graphics, mapTransform, part);
								}
							}
							break;


						case SpatialShapeLayerType.Polygon:
							spatialShapeLayer.ResetShapeCursor();
							while (spatialShapeLayer.MoveToNextShape())
							{
								IShape shapeP = spatialShapeLayer.CurrentShape;
								shapeP.ResetPartCursor();
								while (shapeP.MoveToNextPart())
								{
									// The cast requires polygon-layer parts to implement IPolygon;
									// any other part throws InvalidCastException and stops the
									// render.
									IPolygon part = (IPolygon)shapeP.CurrentPart;
									this.PolygonStyle.Render(graphics, mapTransform, part);
								}
							}
							break;
				
					}
				}
			}
			
		}
		#endregion Methods 

	}
}
