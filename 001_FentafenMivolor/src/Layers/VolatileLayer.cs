/*
 * Renders a map layer whose picture comes from a subclass's GetBitmap, paints it into the shared
 * BufferBitmap, and raises OnBufferChanged after each repaint. Draw either reuses a stored
 * RasterImage (static layer, north-up view) or requests a fresh bitmap, synchronously or through
 * Map.InvokeOnBackground. Two cycle counters, read and written under a lock on BufferBitmap, let a
 * newer request's result win over an older one that finishes later. While a background render
 * runs, BuildFromCache fills the buffer with the last fetched bitmap, rotated to the current
 * orientation.
 */
namespace Fentafen.Mivolor.Layers
{
	using System.Drawing;
	using System.Drawing.Drawing2D;

	using Fentafen.Mivolor.Controls;
	using Fentafen.Mivolor.Layers.Raster;

	public abstract class VolatileLayer : Layer
	{
		#region Fields

		/// <summary>
		/// When true, the stored image is never reused: every Draw requests a new bitmap and
		/// LayerBounds falls back to ServiceBounds.
		/// </summary>
		private bool					_dinamic			= false;

		private Bitmap					_bitmap				= null;

		private Font					_font				= new Font( FontFamily.GenericSansSerif, 7f );

		/// <summary>
		/// Last bitmap from GetBitmap, rotated north-up, with its extent; BuildFromCache shows it
		/// as a placeholder.
		/// </summary>
		private RasterImage				_cachedImage		= null;

		/// <summary>
		/// Snapshot of ImgBitmap for the extent last drawn; RefreshLayer clears it.
		/// </summary>
		private RasterImage				image				= null;

		private bool					_enableMultithreading = true;

		/// <summary>
		/// Incremented once per Draw(Bounds, Size) request; each render carries its own number.
		/// </summary>
		private long _currentDrawingCycle;

		/// <summary>
		/// Number of the newest render painted so far. For example, if requests 3 and 4 run and 4
		/// paints first, this becomes 4 and request 3 is dropped because 3 &gt;= 4 fails.
		/// </summary>
		private long _currentDrawnCycle;

		#endregion

		#region Abtract Properties

		protected abstract Color BaseColor { get; }

		public abstract Bounds ServiceBounds { get; }

		#endregion

		#region Abtract Methods

		/// <summary>
		/// Called from DrawCore, possibly on a background thread; DrawCore reads Image, ImageExtent
		/// and DestinationRectangle from the result.
		/// </summary>
		protected abstract VolatileBitmap GetBitmap(Bounds screenExtent, Size screenSize);

		#endregion

		public VolatileLayer(Map map)
			: base(map)
		{
		}

		public void Redraw()
		{
			Draw();
		}

		public override Bounds LayerBounds
		{
			get 
			{
				if (!_dinamic && image != null)
				{
					return this.image.Bounds;
				}
				return this.ServiceBounds;
			}
		}

		public Bitmap ImgBitmap
		{
			get { return _bitmap; }
			set { _bitmap = value; }
		}

		public bool Dinamic
		{
			get { return _dinamic; }
			set { _dinamic = value; }
		}

		public bool EnableMultithreading
		{
			get { return _enableMultithreading; }
			set { _enableMultithreading = value; }
		}

		/// <summary>
		/// Clearing image forces even a non-dynamic layer to request a new bitmap.
		/// </summary>
		public void RefreshLayer()
		{
			this.image	= null;
			Draw();
		}

		public override void Draw()
		{
			if (BufferBitmap == null) { return; };
			bool emptyBuffer = true;
			Bounds scaledExtent = Map.ScaledExtent;

			if (!IsEmpty)
			{
				Bounds bounds = this.LayerBounds;
				
				// A null extent or null bounds counts as visible.
				bool layerInView = scaledExtent == null || bounds == null || bounds.Intersects(scaledExtent);

				if (layerInView && !this.IsEmpty)
				{
					Bitmap bufferBitmap = this.BufferBitmap;
					if (bufferBitmap == null) { return; };

					Size clientSize;
					lock (bufferBitmap)
					{
						// The requested size is 512 pixels smaller in each dimension than the
						// buffer, so a 1536x1280 buffer asks for 1024x768.
						clientSize = new Size(bufferBitmap.Width - 512, bufferBitmap.Height - 512);
					}

					if (_dinamic || this.image == null)
					{
						if (EnableMultithreading)
						{
							// Paints the cached image first so the buffer is not blank while the
							// background render is pending.
							this.BuildFromCache(scaledExtent);
						}

						this.Draw(scaledExtent, clientSize);

						if (ImgBitmap != null && scaledExtent != null)
						{
							this.image = new RasterImage(ImgBitmap, scaledExtent);
						}
					}
					else
					{
						// In other views the stored image is not repainted, but OnBufferChanged is
						// still raised below.
						if (Map.View == ViewType.NorthSideUp)
						{
							Bounds tempBounds = image.Bounds;

							// Copied so the rotation in GetDestinationRectangleAndRotateBitmap
							// leaves the stored bitmap untouched.
							Bitmap bitm = new Bitmap(image.Bitmap);
							
							Rectangle destRect = GetDestinationRectangleAndRotateBitmap(tempBounds, ref bitm);
							Rectangle srcRect = new Rectangle(0, 0, bitm.Width, bitm.Height);

							lock (BufferBitmap)
							{
								this.BufferGraphics.Clear(Color.Transparent);
								this.BufferGraphics.DrawImage(bitm , destRect, srcRect, GraphicsUnit.Pixel);
							}
						}
					}
					this.OnBufferChanged(new LayerEventArgs(this));
					emptyBuffer = false;
				}
			}

			// Empty layers and layers outside the view are filled with BaseColor.
			if (emptyBuffer)
			{
				if (this.BufferBitmap == null) { return; };
				lock (this.BufferBitmap)
				{
					this.BufferGraphics.Clear(this.BaseColor);
				}
				this.OnBufferChanged(new LayerEventArgs(this));
			}
		}

		protected void Draw(Bounds screenExtent, Size screenSize)
		{
			if (this.BufferBitmap == null) { return; };

			long lastDrawCycle;

			lock (this.BufferBitmap)
			{
				++_currentDrawingCycle;
				lastDrawCycle = _currentDrawingCycle;

				// Only the synchronous path clears here; the background path keeps the cached
				// picture until its result arrives.
				if (!EnableMultithreading)
				{
					this.BufferGraphics.Clear(Color.Transparent);
				}
			}

			if (EnableMultithreading)
			{
				Map.InvokeOnBackground(delegate
				{
					DrawCore(screenExtent, screenSize, lastDrawCycle);
				}, BusyStateIndicator, "void VolatileLayer::Draw(Bounds screenExtent, Size screenSize)");
			}
			else
			{
				DrawCore(screenExtent, screenSize, lastDrawCycle);
			}
		}


		private void DrawCore(Bounds screenExtent, Size screenSize, long lastDrawCycle)
		{
			Rectangle srcRect = new Rectangle();
			VolatileBitmap volatileBitmap = GetBitmap(screenExtent, screenSize);
			Bitmap bitmap = volatileBitmap.Image;
			Bounds bitmapExtent = volatileBitmap.ImageExtent;
			Rectangle destRect = volatileBitmap.DestinationRectangle;

			srcRect = new Rectangle(0, 0, bitmap.Width, bitmap.Height);

			bool isNewer;
			lock (this.BufferBitmap)
			{
				// Early check skips marshalling a result that a newer render has already replaced.
				isNewer = (lastDrawCycle >= _currentDrawnCycle);
			}
			if (isNewer)
			{
					bool requiresUpdate = false;
					Map.Invoke(new System.Windows.Forms.MethodInvoker(delegate
					{
						lock (this.BufferBitmap)
						{
							// Checked again inside the invoked delegate, because another render
							// may have painted after the first check.
							requiresUpdate = (lastDrawCycle >= _currentDrawnCycle);

						}
						if (requiresUpdate)
						{
							lock (this.BufferBitmap)
							{
								this.BufferGraphics.Clear(Color.Transparent);
								this.BufferGraphics.DrawImage(bitmap, destRect, srcRect, GraphicsUnit.Pixel);
								this._currentDrawnCycle = lastDrawCycle;
							}

							Map.TransformFromScreenToPixelPoint(destRect.Location);
							
							Map.TransformFromScreenToPixelPoint(new Point(destRect.Right, destRect.Bottom));

							// Kept north-up so BuildFromCache can rotate it to whatever
							// orientation is current later.
							_cachedImage = new RasterImage(GetNorthRotatedBitmapBitmap(bitmap), bitmapExtent);
						}
						// Raised even when the result was stale and nothing was painted.
						this.OnBufferChanged(new LayerEventArgs(this));
					}));
			}
		}

		private void BuildFromCache(Bounds screenExtent)
		{
			if (Map.View == ViewType.NorthSideUp && _cachedImage != null)
			{
				Bitmap bitm = new Bitmap(_cachedImage.Bitmap);
				Rectangle destRect = GetDestinationRectangleAndRotateBitmap(_cachedImage.Bounds, ref bitm);

				Rectangle srcRect = new Rectangle(0, 0, bitm.Width, bitm.Height);

				lock (this.BufferBitmap)
				{
					this.BufferGraphics.Clear(Color.Transparent);
					this.BufferGraphics.DrawImage(bitm, destRect, srcRect, GraphicsUnit.Pixel);
				}
			}
			else
			{
				lock (this.BufferBitmap)
				{
					this.BufferGraphics.Clear(Color.Transparent);
				}
			}
		}

		public override void Invalidate()
		{
		}

		/// <summary>
		/// Funcția returneaza suprafața screen unde trebuie sa se plaseze bitmap-ul. 
		/// </summary>
		protected Rectangle GetDestinationRectangleAndRotateBitmap(Bounds bounds, ref Bitmap bitmap)
		{
			Rectangle destinationRect = Rectangle.Empty;

			// The bounds' corners go to scene coordinates, then to screen coordinates only when
			// the layer is scaled.
			Point point2 = Map.TransformFromPixelPointToScene(new Point((int)bounds.Left, (int)bounds.Top));
			Point point1 = Map.TransformFromPixelPointToScene(new Point((int)bounds.Right, (int)bounds.Bottom));

			if (this.IsScaled)
			{
				point2 = Map.TransformFromSceneToScreen(point2);
				point1 = Map.TransformFromSceneToScreen(point1);
			}

			if (Map.IsForcedToDisplayNorthSideUp == false)
			{
				if (Map.Orientation == OrientationType.East || Map.Orientation == OrientationType.West)
				{
					// For east or west orientation the rectangle spans from point1.Y down to
					// point2.Y, and the bitmap is copied and rotated 270 degrees to match.
					destinationRect = new Rectangle(new Point(point2.X, point1.Y), new Size(point1.X - point2.X, point2.Y - point1.Y));
				
					bitmap = new Bitmap(bitmap);
					bitmap.RotateFlip(RotateFlipType.Rotate270FlipNone);
				}
				else
				{
					destinationRect = new Rectangle(point2, new Size(point1.X - point2.X, point1.Y - point2.Y));
				}
			}
			else
			{
				destinationRect = new Rectangle(point2, new Size(point1.X - point2.X, point1.Y - point2.Y));
			}

			return destinationRect;
		}

		protected Bitmap GetNorthRotatedBitmapBitmap(Bitmap bitmap)
		{
			// Each non-north orientation rotates a copy; for any other orientation the same bitmap
			// instance is returned.
			if (Map.Orientation == OrientationType.East)
			{
				bitmap = new Bitmap(bitmap);
				bitmap.RotateFlip(RotateFlipType.Rotate90FlipNone);
			}
			else if (Map.Orientation == OrientationType.West)
			{
				bitmap = new Bitmap(bitmap);
				bitmap.RotateFlip(RotateFlipType.Rotate270FlipNone);
			}
			else if (Map.Orientation == OrientationType.South)
			{
				bitmap = new Bitmap(bitmap);
				bitmap.RotateFlip(RotateFlipType.Rotate180FlipNone);
			}

			return bitmap;
		}
	}
}
