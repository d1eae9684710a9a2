/*
 * Draws one spatial layer onto a map view, holding the layer, an optional value and legend for
 * coloring, and a link to the owning viewer control. Render walks the layer's shape, part and
 * point cursors. It reprojects each point when both the layer and the control carry projections,
 * maps it to screen pixels through the MapTransform and draws it by layer type. Line layers are
 * handed to the display properties through Render2. Setting Visible or ShapesToDraw clears the
 * parent's cached view and invalidates it, so the change shows on the next paint.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using NorvaZo=RallaRia.UnitSystem.NorvaZo;
using RallaRia.VALVIDEX.SpatialTools.Interfaces;
using RallaRia.VALVIDEX.SpatialTools;
using RallaRia.RepresentationSystem;
using RallaRia.UnitSystem;

namespace RallaRia.VALVIDEX.SpatialControls
{
	
	public class SpatialLayerViewItem
	{
		#region Fields (30) 

		//draw every shape, this repesents the max Long value... and that the number has not been set
        private long _shapesToDraw = 9223372036854775807;
		
		private string _name;
		private bool _drawPolygons;
		private ISpatialLayer _spatialLayer;
		private ISpatialValue _spatialValue;
		private SpatialLayerViewerControl _spatialLayerViewControl;
		private bool _visible;
		private ILegend _legend;
		private ArrayList _metaData = new ArrayList();
		private Representation _representation;
		
		// brushes
		private readonly Brush _redBrush = new SolidBrush(Color.Red);
		private readonly Brush _silverBrush = new SolidBrush(Color.Silver);
		
		// pen used to draw polygons
		private readonly Pen _blackPen = new Pen(Color.Black);
		
		/// <summary>
		/// Initialized true, which makes the no-legend polygon path draw each part as an open
		/// polyline plus a separate dashed closing segment instead of a closed outline.
		/// </summary>
		private bool _closePolygonWithAlternateLine = true;
		/// <summary>
		/// Red pen used for that closing segment; every constructor makes it dashed.
		/// </summary>
		private Pen _penClosePoly = new Pen(System.Drawing.Color.Red);
		/// <summary>
		/// Used by Render2; the constructors that take no properties keep this default instance.
		/// </summary>
		private SpatialViewItemDisplayProperties _properties = new SpatialViewItemDisplayProperties();
		
		#endregion Fields 

		#region Constructors (3) 

		public SpatialLayerViewItem(ISpatialLayer spatialLayer)
		{
			this._spatialLayer = spatialLayer;
			
			this._penClosePoly.DashStyle = DashStyle.Dash;
		}
		public SpatialLayerViewItem(ISpatialLayer spatialLayer, SpatialViewItemDisplayProperties properties)
		{
			this._properties = properties;
			this._spatialLayer = spatialLayer;
			
			this._penClosePoly.DashStyle = DashStyle.Dash;
		}

		/// <summary>
		/// Takes the representation from the value when it implements ISpatialValueRepresentation;
		/// otherwise the representation stays null.
		/// </summary>
		public SpatialLayerViewItem(ISpatialLayer spatialLayer, ISpatialValue spatialValue)
		{
			this._spatialLayer = spatialLayer;
			this._spatialValue = spatialValue;
			if(spatialValue != null && spatialValue is ISpatialValueRepresentation)
			{
				this._representation = ((ISpatialValueRepresentation)spatialValue).Representation;
			}
			
			this._penClosePoly.DashStyle = DashStyle.Dash;
		}

		public SpatialLayerViewItem(ISpatialLayer spatialLayer, ISpatialValue spatialValue, ILegend legend)
		{
			this._spatialLayer = spatialLayer;
			this._spatialValue = spatialValue;
			if(spatialValue != null && spatialValue is ISpatialValueRepresentation)
			{
				this._representation = ((ISpatialValueRepresentation)spatialValue).Representation;
			}
			this._legend = legend;
			
			this._penClosePoly.DashStyle = DashStyle.Dash;
		}

		/// <summary>
		/// Stores the given representation as is, without consulting the value.
		/// </summary>
		public SpatialLayerViewItem(ISpatialLayer spatialLayer, Representation representation, ISpatialValue spatialValue, ILegend legend)
		{
			this._spatialLayer = spatialLayer;
			this._spatialValue = spatialValue;
			this._legend = legend;
			this._representation = representation;
			
			this._penClosePoly.DashStyle = DashStyle.Dash;
		}
		#endregion Constructors 
		#region Properties (11) 

		public bool DrawPolygons
		{
			set
			{
				this._drawPolygons = value;
			}
			get
			{
				return this._drawPolygons;
			}
		}

		public string Name
		{
			set
			{
				this._name = value;
			}
			get
			{
				return this._name;
			}
		}

		public ISpatialLayer SpatialLayer
		{
			set
			{
				this._spatialLayer = value;
			}
			get
			{
				return this._spatialLayer;
			}
		}

		public ISpatialValue SpatialValue
		{
			set
			{
				this._spatialValue = value;
			}
			get
			{
				return this._spatialValue;
			}
		}

        /// <summary>
        /// Limits how many polygon shapes Render draws, counted from the start of the layer's shape
        /// cursor; point and line layers ignore it.
        /// </summary>
        public long ShapesToDraw
        {
            set 
            {
                this._shapesToDraw = value;
                long numOfShapes = ShapeCount;

                // Clamps into 0..ShapeCount: with 120 shapes, setting 500 stores 120 and setting
                // -3 stores 0; a layer that is not a shape layer has ShapeCount 0, so any value
                // becomes 0.
                if (this._shapesToDraw > numOfShapes)
                    this._shapesToDraw = numOfShapes;
                else if (this._shapesToDraw < 0)
                    this._shapesToDraw = 0;
                // Only a visible item with a parent triggers a redraw; a hidden item just stores
                // the limit.
                if (Visible && this.Parent != null)
                {
                    this.Parent.ClearCachedView();
                    this.Parent.Invalidate();
                }
            }
            get
            {
                // The getter clamps too and writes the result back, so the unset default becomes
                // ShapeCount on the first read.
                long numOfShapes = ShapeCount;
                if( this._shapesToDraw > numOfShapes)
                    this._shapesToDraw = numOfShapes;
                else if (this._shapesToDraw < 0)
                    this._shapesToDraw = 0;
                return this._shapesToDraw;
            }
            
        }

        /// <summary>
        /// Zero when the layer is null or not an ISpatialShapeLayer.
        /// </summary>
        public long ShapeCount
        {
            get 
            {
                long shapeCount = 0;
                ISpatialShapeLayer ssl = this._spatialLayer as ISpatialShapeLayer;
                if (ssl != null)
                    shapeCount = ssl.ShapeCount;
                return shapeCount; 
            }
        }

		public bool Visible
		{
			set
			{
				// Redraws on every assignment, even when the value is unchanged, clearing the
				// parent's cached view before invalidating it.
				this._visible = value;
				if (this.Parent != null)
				{
					this.Parent.ClearCachedView();  
					this.Parent.Invalidate();
				}
			}
			get
			{
				return this._visible;
			}
		}

		public ILegend Legend
		{
			set
			{
				this._legend = value;
			}
			get
			{
				return this._legend;
			}
		}

		/// <summary>
		/// Write-only; forwards to the legend and has no effect when no legend is set.
		/// </summary>
		public int Transparent
		{
			set
			{
				if (this._legend != null)
				{
					this._legend.Transparency = value;
				}
			}
		}

		/// <summary>
		/// Returns the live list, so entries added through it and through AddMetaData land in the
		/// same collection.
		/// </summary>
		public IList MetaData
		{
			get
			{
				return this._metaData;
			}
		}

		public Representation Representation
		{
			set
			{
				this._representation = value;
			}
			get
			{
				return this._representation;
			}
		}

		/// <summary>
		/// Set by the owning control; Render uses it without a null check.
		/// </summary>
		internal SpatialLayerViewerControl Parent
		{
			get
			{
				return this._spatialLayerViewControl;
			}
			set
			{
				this._spatialLayerViewControl = value;
			}
		}

		#endregion Properties 

		#region Methods (4) 

		// Public Methods (3) 

		public void Render(System.Drawing.Graphics graphics, MapTransform mapTransform)
		{
			// Draws nothing unless the item is visible, has a layer, the target world extent is
			// not null and the layer is a shape layer.
			if (this.Visible)
			{
				if (this._spatialLayer != null)
				{
					// Stays null for layers that are not ISpatiallyProjected, which skips
					// reprojection below.
					SpatialProjection sourceProjection = null;
                    if (this._spatialLayer is ISpatiallyProjected)
					{
                        sourceProjection = ((ISpatiallyProjected)this._spatialLayer).SourceProjection;
					}

					ISpatialExtent worldExtent = mapTransform.TargetWorldExtent;
					if (!worldExtent.IsNull() && this._spatialLayer is ISpatialShapeLayer)
					{
						System.Drawing.Brush hatchBrush = new System.Drawing.Drawing2D.HatchBrush(
							System.Drawing.Drawing2D.HatchStyle.ForwardDiagonal,
							System.Drawing.Color.Black,
							System.Drawing.Color.White);

						BaseNumber centerEasting = BaseNumber.Divide(NorvaZo.Add(worldExtent.East, worldExtent.West), 2.0);
						if (this._spatialLayerViewControl.ProjectionView != null)
							centerEasting.TargetUnitOfMeasure = this._spatialLayerViewControl.ProjectionView.UomProjection;

						BaseNumber centerNorthing = BaseNumber.Divide(NorvaZo.Add(worldExtent.North, worldExtent.South), 2.0);
						if (this._spatialLayerViewControl.ProjectionView != null)
							centerNorthing.TargetUnitOfMeasure = this._spatialLayerViewControl.ProjectionView.UomProjection;

						if (this._spatialLayer is ISpatialShapeLayer)
						{
							ISpatialShapeLayer spatialShapeLayer = (ISpatialShapeLayer)this._spatialLayer;

							switch (spatialShapeLayer.ShapeLayerType)
							{
								// Each point becomes a 3 by 3 pixel red ellipse whose top-left
								// corner sits on the screen position, so the mark is offset right
								// and down from the point.
								case SpatialShapeLayerType.Point:
									spatialShapeLayer.ResetShapeCursor();
									while (spatialShapeLayer.MoveToNextShape())
									{
										IShape pointShape = spatialShapeLayer.CurrentShape;
										pointShape.ResetPartCursor();
										while (pointShape.MoveToNextPart())
										{
											IPart part = pointShape.CurrentPart;
											part.ResetPointCursor();
											while (part.MoveToNextPoint())
											{
												IPoint currentPoint = part.CurrentPoint;
												// Reprojection needs both the layer's source
												// projection and the control's view projection:
												// points go to geographic coordinates, then into the
												// view's projection, before WorldToScreen.
												if (sourceProjection != null && this._spatialLayerViewControl.ProjectionView != null)
												{
													currentPoint = sourceProjection.ConvertToGeographic(currentPoint);
													currentPoint = this._spatialLayerViewControl.ProjectionView.ConvertFromGeographic(currentPoint);
												}
												Point pPoint = mapTransform.WorldToScreen(currentPoint);
												graphics.FillEllipse(this._redBrush, pPoint.X, pPoint.Y, 3, 3);
											}
										}
									}
									break;

								// Line layers are drawn entirely by the display properties' line
								// style.
								case SpatialShapeLayerType.Line:
									Render2(graphics, mapTransform);
									break;
								case SpatialShapeLayerType.Polygon:
									// The colored path needs both a legend and a value; if the
									// value is not an ISpatialValueType nothing is drawn, since
									// the outline-only path is reached only when one of them is
									// missing.
									if (this._legend != null && this._spatialValue != null)
									{
										if (this._spatialValue is ISpatialValueType)
										{
										    
                                            long numShapesdrawn = 0;
											spatialShapeLayer.ResetShapeCursor();
											while (spatialShapeLayer.MoveToNextShape())
											{
                                                // The counter rises before the check, so with a
                                                // limit of 3 shapes one to three are drawn and the
                                                // fourth returns from Render entirely; a limit of 0
                                                // draws nothing.
                                                numShapesdrawn++;
                                                if (numShapesdrawn > this._shapesToDraw)
                                                {
                                                    return;
                                                }
                                                IShape spatialShape = spatialShapeLayer.CurrentShape;

												IValueType currentValueType = ((ISpatialValueType) this._spatialValue).ValueType;

												spatialShape.ResetPartCursor();

                                                while (spatialShape.MoveToNextPart())
												{
													IPart part = spatialShape.CurrentPart;
													// Sized from part.Count, so the cursor is expected
													// to yield exactly that many points.
													PointF[] pathPoints = new PointF[part.Count];
													int pathPointIndex = 0;
													
													part.ResetPointCursor();
													while (part.MoveToNextPoint())
													{
														IPoint currentPoint = part.CurrentPoint;
														if (sourceProjection != null && this._spatialLayerViewControl.ProjectionView != null)
														{
															currentPoint = sourceProjection.ConvertToGeographic(currentPoint);
															currentPoint = this._spatialLayerViewControl.ProjectionView.ConvertFromGeographic(currentPoint);
														}
														pathPoints[pathPointIndex++] = mapTransform.WorldToScreen(currentPoint);
													}
													Brush brush = this._legend.GetBrush(currentValueType);
													// A legend brush fills the part and outlines it only
													// when DrawPolygons is set; the fallbacks below
													// always outline in black.
													if(brush != null)
													{
														// Drawing exceptions are caught here, so one failing
														// part does not stop the remaining shapes.
														try
														{
															graphics.FillPolygon(brush, pathPoints);
															if (this._drawPolygons)
															{
																graphics.DrawPolygon(this._blackPen, pathPoints);
															}
														}
														catch
														{
														}
													}
													else
													{
														// Without a legend brush the part is filled silver
														// for a null value, red otherwise, and hatched when
														// there is no value type at all.
														if (currentValueType != null)
														{
															if (currentValueType.IsNull)
															{
																graphics.FillPolygon(this._silverBrush, pathPoints);
															}
															else
															{
																graphics.FillPolygon(this._redBrush, pathPoints);
															}
													
															graphics.DrawPolygon(this._blackPen, pathPoints);
														}
														else
														{
															//default to weird hatch brush
															graphics.FillPolygon(hatchBrush, pathPoints);
															graphics.DrawPolygon(this._blackPen, pathPoints);
														}
													}
												}
											}
										}
									}
									else
									{
                                        // Outline-only path used when the legend or the value is
                                        // missing; it honors the same shape limit.
                                        spatialShapeLayer.ResetShapeCursor();
                                        long numShapesdrawn = 0;

										while (spatialShapeLayer.MoveToNextShape())
										{
                                            numShapesdrawn++;
                                            if (numShapesdrawn > this._shapesToDraw)
                                            {
                                                return;
                                            }
											IShape shape = spatialShapeLayer.CurrentShape;
											shape.ResetPartCursor();
											while (shape.MoveToNextPart())
											{
												IPart part = shape.CurrentPart;

												PointF[] pathPoints = new PointF[part.Count];
												// Empty parts are skipped, so no zero-length point
												// array reaches the drawing calls.
												if (part.Count > 0)
												{
													int pathPointIndex = 0;
													Point track = new Point();
													part.ResetPointCursor();
													while (part.MoveToNextPoint())
													{
														IPoint currentPoint = part.CurrentPoint;
														if (sourceProjection != null && this._spatialLayerViewControl.ProjectionView != null)
														{
															currentPoint = sourceProjection.ConvertToGeographic(currentPoint);
															currentPoint = this._spatialLayerViewControl.ProjectionView.ConvertFromGeographic(currentPoint);
														}
														
														//make the last point to not close the polygon
														if(this._closePolygonWithAlternateLine && pathPointIndex == part.Count-1)
														{
															// Captures the screen position of the last point,
															// index Count - 1, as the start of the dashed
															// closing segment.
															track = mapTransform.WorldToScreen(currentPoint);
														}
														
														pathPoints[pathPointIndex++] = mapTransform.WorldToScreen(currentPoint);
													}
													Pen pen = this._blackPen;
													Pen penClose = this._penClosePoly;
													Brush brush = null;

													if (brush != null)
													{
														try
														{
															graphics.FillPolygon(brush, pathPoints);
														}
														catch
														{
														}
													}
													if(pen != null)
													{
														try
														{
															// For a five-point part, DrawLines joins points 0 to
															// 4 and the dashed pen then joins point 4 back to
															// point 0; parts of three or fewer points get no
															// closing segment.
															if(this._closePolygonWithAlternateLine)
																{
																	graphics.DrawLines(pen, pathPoints);
																if (pathPoints.Length > 3)
																	graphics.DrawLine(penClose,
																		track.X,track.Y,
																		pathPoints[0].X,
																		pathPoints[0].Y);
																	}
															else
																{
																	// With the alternate closing off, DrawPolygon closes
																	// the outline itself in the black pen.
																	graphics.DrawPolygon(pen, pathPoints);
															}
															
														}
														catch
														{
														}
													}
												}	
											}
										}
									}
									break;
							}
						}
					}
				}
			}
		}
		
		/// <summary>
		/// Draws through the display properties with no shape limit, legend or reprojection; Render
		/// calls it for line layers.
		/// </summary>
		public void Render2(System.Drawing.Graphics graphics, MapTransform mapTransform)
		{
			if (this.Visible && this._properties != null)
			{
				this._properties.Render(graphics, mapTransform, this._spatialLayer);
			}
		}
		
		/// <summary>
		/// Appends to the list returned by MetaData; null and duplicate entries are kept as given.
		/// </summary>
		public void AddMetaData(Object metaData)
		{
			this._metaData.Add(metaData);
		}
		#endregion Methods 

	}
}
