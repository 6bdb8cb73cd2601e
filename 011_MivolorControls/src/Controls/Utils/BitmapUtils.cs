/*
 * Converts images between GDI+ Bitmap and WPF BitmapSource. BitmapFromSource goes through an
 * in-memory BMP encoding. BitmapToSource goes through a GDI bitmap handle that is released
 * afterwards. BitmapToSource2 goes through PNG and hands decoding to the application dispatcher
 * when called from another thread. The BitmapSource results are frozen.
 */
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Media.Imaging;
using System.Runtime.InteropServices;
using System.Drawing.Imaging;
using XY = Mivolor.Controls.Geometries.Point;

namespace Mivolor.Controls.Controls.Utils
{
	public static class BitmapUtils
	{
		#region Public methods

		/// <summary>
		/// Frees the GDI handle created by Bitmap.GetHbitmap in BitmapToSource.
		/// </summary>
		[DllImport("gdi32")]
		public static extern bool DeleteObject(IntPtr hObject);

		public static Bitmap BitmapFromSource(BitmapSource bitmapsource)
		{
			Bitmap bitmap;
			using (MemoryStream outStream = new MemoryStream())
			{
				BitmapEncoder enc = new BmpBitmapEncoder();
				enc.Frames.Add(BitmapFrame.Create(bitmapsource));
				enc.Save(outStream);
				// The stream-backed bitmap is copied into a new Bitmap before the stream is
				// disposed, because a GDI+ Bitmap loaded from a stream needs that stream open for
				// as long as it lives.
				using (Bitmap streamBitmap = new Bitmap(outStream))
				{
					bitmap = new Bitmap(streamBitmap);
				}
			}
			return bitmap;
		}

		public static BitmapSource BitmapToSource(Bitmap bitmap)
		{
			if (bitmap == null)
			{
				return null;
			}

			// Locking the bitmap serializes conversions of the same instance. The handle from
			// GetHbitmap is freed in finally even when creation fails, and a failure returns null
			// after logging.
			lock (bitmap)
			{
				IntPtr ip = bitmap.GetHbitmap();
				BitmapSource bitmapSource = null;

				try
				{
					BitmapSizeOptions sizeOptions = BitmapSizeOptions.FromEmptyOptions();
					bitmapSource = System.Windows.Interop.
						Imaging.CreateBitmapSourceFromHBitmap(ip,
							IntPtr.Zero,
							System.Windows.Int32Rect.Empty,
							sizeOptions);
					// Freezing lets the result be used on threads other than the one that created
					// it.
					bitmapSource.Freeze();
				}
				catch (Exception ex)
				{
					ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, ex.ToString());
					bitmapSource = null;
				}
				finally
				{
					DeleteObject(ip);
				}

				return bitmapSource;
			}
		}

		public static BitmapSource BitmapToSource2(Bitmap bitmap)
		{
			if (System.Windows.Application.Current.Dispatcher == null)
			{
				return null;
			}
			try
			{
				using (var ms = new MemoryStream())
				{
					bitmap.Save(ms, ImageFormat.Png);
					ms.Seek(0, SeekOrigin.Begin);
					// the bitmap source has to be created on the UI thread

					if (InvokeRequired)
					{
						// Dispatcher.Invoke runs synchronously, so the stream is still open inside
						// the using block while the UI thread decodes it.
						return (BitmapSource)Application.Current.Dispatcher.Invoke( 
							new Func<Stream, BitmapSource>(CreateBitmapSourceFromBitmap), 
							System.Windows.Threading.DispatcherPriority.Normal, ms);
					}
					else
					{
						return CreateBitmapSourceFromBitmap(ms);
					}
				}
			}
			catch (Exception)
			{
				return null;
			}
		}

		private static bool InvokeRequired
		{
			// True when the calling thread's dispatcher is not the application's dispatcher.
			get { return !(System.Windows.Threading.Dispatcher.CurrentDispatcher == Application.Current.Dispatcher); }
		}

		public static BitmapSource CreateBitmapSourceFromBitmap(Stream stream)
		{
			// http://msdn.microsoft.com/en-us/library/ms750796.aspx
			var decoder = BitmapDecoder.Create(stream, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.OnLoad);
			// OnLoad caches the decoded pixels so the stream can be closed afterwards; Single
			// requires the image to have exactly one frame.
			BitmapSource bitmapSource = new WriteableBitmap(decoder.Frames.Single());
			var result = BitmapFactory.ConvertToPbgra32Format(bitmapSource) as WriteableBitmap;
			result.Freeze();
			return result;
		}

		#endregion
	}
}
