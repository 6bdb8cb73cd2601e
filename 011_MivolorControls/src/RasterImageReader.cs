/*
 * Opens raster files through GDAL, loads their georeferencing and band layout, and cuts 256x256
 * Bitmap tiles addressed by Bing-style quadkeys out of them. The usual path is prepareImage, which
 * does the following in order: it opens the dataset, copies the geotransform and projection into
 * the properties, and picks a GDI+ pixel format and ReadRaster band map in getBitmapBands. For a
 * non-Mercator source it then swaps the dataset for a reprojected copy held in memory or in a
 * temporary GeoTIFF. getTileDirect then turns each quadkey into a source pixel window and reads
 * it, resampled, into a tile. The static lockObject serialises opening, and per-instance locks
 * guard the dataset and the geotransform properties. GDAL copy progress is passed through
 * SampleDelegateMethod to the RasterImageReaderProgress event.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;

using OSGeo.OGR;
using OSGeo.GDAL;
using OSGeo.OSR;

using DotSpatial.Topology;
using Mivolor.Controls.Projections;
using Mivolor.Utils;
using System.Drawing;
using System.Drawing.Imaging;
using Driver = OSGeo.GDAL.Driver;

namespace Mivolor.Controls
{
    /// <summary>
    /// Holds one GDAL dataset at a time, together with the geotransform and band layout that tile
    /// reads depend on. Before tiles are requested, callers set up state with prepareImage, or with
    /// openImage, readImageProperties and getBitmapBands in that order.
    /// </summary>
    public class RasterImageReader
    {
        /// <summary>
        /// GDAL тип изображения
        /// </summary>
        private Dataset dataset;

        /// <summary>
        /// Number of bands ReadRaster writes per pixel. It starts at 1, grows in getBitmapBands as
        /// RGB or alpha bands are met, and is then set for the chosen format. It is not reset
        /// between calls, so a second getBitmapBands starts from the value the first one left.
        /// </summary>
        private int channelCount = 1;
        /// <summary>
        /// GDI+ format chosen by getBitmapBands. getTileDirect uses it as the LockBits format, so
        /// it must agree with nPixelSpace and channelCount.
        /// </summary>
        private PixelFormat eFormat;
        /// <summary>
        /// GDAL sample type that ReadRaster converts pixels into, for example GDT_Byte for the
        /// 24bpp and 32bpp formats.
        /// </summary>
        private DataType nDataType;
        /// <summary>
        /// Bytes from one pixel to the next in the locked buffer, equal to channels times sample
        /// size. Examples: 3 for 24bpp RGB, 4 for 32bpp ARGB, 8 for 64bpp ARGB (4 channels of 2
        /// bytes).
        /// </summary>
        private int nPixelSpace;
        /// <summary>
        /// ReadRaster band list. Slot k receives the 1-based GDAL band written to byte k of each
        /// pixel. GDI+ stores 24bpp and 32bpp pixels as B,G,R,A, which is why blue goes to slot 0
        /// and red to slot 2. Every slot starts at band 1, and only the first channelCount entries
        /// are read.
        /// </summary>
        private int[] bandMap = new int[] { 1, 1, 1, 1 };
        /// <summary>
        /// Palette built by getBitmapBands for 8bpp indexed rasters. getTileDirect reads its
        /// Entries to replace colour indices with ARGB values.
        /// </summary>
        private ColorPalette pal;
        /// <summary>
        /// Set once the dataset has been replaced by a Spherical Mercator copy, so readTileImage
        /// does not reproject again. openImage clears it for each newly opened file.
        /// </summary>
        private bool datasetReprojected = false;

        /// <summary>
        /// One shared, zero-filled (so fully transparent) 32bpp tile returned for tiles outside the
        /// raster and for reads that keep failing. Every such call returns this same instance, so
        /// callers must not draw on it or dispose it.
        /// </summary>
        private Bitmap emptyBitmap = new Bitmap(256,256, PixelFormat.Format32bppArgb);

        /// <summary>
        /// Происходит при построении растра
        /// </summary>
        public event RasterImageReaderProgressEventHandler RasterImageReaderProgress;

        /// <summary>
        /// Static, so it serialises openImage and prepareImage across all instances, including GDAL
        /// driver registration.
        /// </summary>
        private static object  lockObject = new object();

        /// <summary>
        /// GetTempPath already ends with a directory separator, so plain concatenation gives a
        /// subfolder of the temp directory. prepareImage creates the folder, and getImage and
        /// reprojectImage write copies into it.
        /// </summary>
        string temp_folder = System.IO.Path.GetTempPath() + "FentafenDesktopRasterCache";

        /// <summary>
        /// Total step count sent with each progress event. reprojectImage sets it to 3 on its
        /// three-stage path; otherwise it keeps its current value, initially 1.
        /// </summary>
        private int steps = 1;

        /// <summary>
        /// Path given to prepareImage, reported with every progress event so listeners can tell
        /// which file is being processed.
        /// </summary>
        private string image_full_name = string.Empty;

        #region Параметры

        /// <summary>
        /// Upper-left corner of the raster in the dataset's coordinate system, filled from
        /// geotransform entries 0 and 3 by getImageProperties. getTileDirect measures tile offsets
        /// from this point.
        /// </summary>
        public double XUpperLeftCorner
        {
            get;
            set;
        }
        public double YUpperLeftCorner
        {
            get;
            set;
        }
        /// <summary>
        /// Map units per source pixel, from geotransform entries 1 and 5. YResolution is negative
        /// for north-up rasters, which is why getTileDirect takes Math.Abs of it.
        /// </summary>
        public double XResolution
        {
            get;
            set;
        }
        public double YResolution
        {
            get;
            set;
        }
        public double XRotation
        {
            get;
            set;
        }
        public double YRotation
        {
            get;
            set;
        }

        /// <summary>
        /// Raster size in pixels. getTileDirect uses it to discard tiles outside the image and to
        /// clip tiles on its right and bottom edges.
        /// </summary>
        public int XRasterSize
        {
            get;
            set;
        }
        public int YRasterSize
        {
            get;
            set;
        }

        /// <summary>
        /// Source projection. getImageProperties fills it only while it is null, so reprojecting
        /// the dataset leaves it unchanged. prepareImage compares it with Spherical Mercator to
        /// decide whether to reproject.
        /// </summary>
        public ProjectionOsr Projection
        {
            get;
            set;
        }
        
        #endregion Параметры

        #region Public Properties

        /// <summary>
        /// Датасет изображения
        /// </summary>
        public Dataset Dataset
        {
            get
            {
                return dataset;
            }
            // Setting the dataset does not dispose the previous one, reload the geotransform, or
            // reset datasetReprojected.
            set
            {
                dataset = value;
            }
        }

        

        /// <summary>
        /// Драйвер изображения
        /// </summary>
        public Driver Driver
        {
            get;
            set;
        }

        /// <summary>
        /// Формат изображения
        /// </summary>
        public PixelFormat PixelFormat
        {
            get
            {
                return eFormat;
            }
            set
            {
                eFormat = value;
            }
        }
        /// <summary>
        /// Тип данных изображения
        /// </summary>
        public DataType DataType
        {
            get
            {
                return nDataType;
            }
            set
            {
                nDataType = value;
            }
        }
        public int PixelSpace
        {
            get
            {
                return nPixelSpace;
            }
            set
            {
                nPixelSpace = value;
            }
        }

        /// <summary>
        /// Количество каналов
        /// </summary>
        public int ChannelCount
        {
            get
            {
                return channelCount;
            }
            set
            {
                channelCount = value;
            }
        }

        /// <summary>
        /// Палитра растра
        /// </summary>
        public ColorPalette Pal
        {
            get
            {
                return pal;
            }
            set
            {
                pal = value;
            }
        }

        #endregion   
     
        #region Public Events

        /// <summary>
        /// Raises RasterImageReaderProgress when it has subscribers and does nothing otherwise;
        /// SampleDelegateMethod calls it for every GDAL progress report.
        /// </summary>
        protected virtual void OnRasterImageReaderProgress
                    (object sender, ReaderProgressEventArgs e)
        {
            if (RasterImageReaderProgress != null)
            {
                RasterImageReaderProgress(sender, e);
            }
        }

        #endregion

        #region Public Methods

        /// <summary>
		/// Открытие изображения
		/// </summary>
        /// <param name="path"> Путь к файлу растра </param>
		public void openImage(string path)
		{
            // prepareImage calls this while already holding lockObject. Monitor locks are
            // reentrant, so the nested lock does not block.
            lock (lockObject)
            {
                try
                {
                    // Registration runs on every open, so any GDAL or OGR driver is available
                    // whichever entry point is called first.
                    Gdal.AllRegister();
                    Ogr.RegisterAll();
                    // Shared read-only open lets GDAL hand back an already open handle for the
                    // same path instead of opening the file again.
                    dataset = Gdal.OpenShared(path, Access.GA_ReadOnly);
                    // A freshly opened file has not been reprojected yet, even if the previous
                    // dataset had been.
                    datasetReprojected = false;
                    Driver = dataset.GetDriver();
                }
                catch (TypeInitializationException ex)
                {
                    // A TypeInitializationException here means the GDAL wrapper's static setup
                    // failed. The GDAL_DATA and driver path options are logged to help find the
                    // native files, then the original exception is rethrown with its stack intact.
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, ex.ToString());

                    // Trace the values of the environment variables used by gdal.
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_INFO, "Read GDAL_DATA from OSGeo.GDAL.Gdal.GetConfigOption: " +
                        OSGeo.GDAL.Gdal.GetConfigOption("GDAL_DATA", ""));
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_INFO, "Read GDAL_DRIVER_PATH from OSGeo.GDAL.Gdal.GetConfigOption: " +
                        OSGeo.GDAL.Gdal.GetConfigOption("GDAL_DRIVER_PATH", ""));
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_INFO, "Read OGR_DRIVER_PATH from OSGeo.GDAL.Gdal.GetConfigOption: " +
                        OSGeo.GDAL.Gdal.GetConfigOption("OGR_DRIVER_PATH", ""));
                    throw;
                }
                catch (System.Exception ex)
                {
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, ex.ToString());
                    throw;
                }
            }
		}

        /// <summary>
        /// Закрытие изображения
        /// </summary>
		public void closeImage()
		{
            // Disposes whichever dataset the field holds, which after prepareImage or
            // readTileImage may be the reprojected copy. The field keeps pointing at the disposed
            // object.
            dataset.Dispose();
		}

        /// <summary>
        /// Чтение параметров изображения
        /// </summary>
		public void readImageProperties()
		{
            // Reloads the properties from the current dataset. getImageProperties does nothing
            // when the dataset is null.
            getImageProperties(this.dataset);
		}

        /// <summary>
        /// Получение каналов и формата изображения
        /// </summary>
        public void getBitmapBands()
        {
            // A dataset without bands leaves the format, band map and palette from any earlier
            // call unchanged.
            if (dataset.RasterCount == 0)
                return;
            bool hasAlpha = false;
            bool hasPal = false;
            // Becomes 16 as soon as any band is wider than 8 bits, which moves the format choice
            // below to a 16-bit-per-channel format.
            int raster_depth = 8;
            ColorTable ct = null;
            for (int band = 0; band < dataset.RasterCount; band++)
            {
                // The loop counter is 0-based and GDAL bands are 1-based, hence band + 1 here and
                // in every bandMap assignment.
                Band rBand = dataset.GetRasterBand(band + 1);
                // Определяем разрядность растра
                if (Gdal.GetDataTypeSize(rBand.DataType) > 8)
                    raster_depth = 16;

                // Maps each band's colour interpretation to a slot. Each case ends with continue,
                // which skips the fallback after the switch. Example for an R,G,B,A file: band 1
                // goes to slot 2, band 2 to slot 1, band 3 to slot 0 and band 4 to slot 3. That
                // gives bandMap {3,2,1,4} and channelCount 4.
                switch (rBand.GetRasterColorInterpretation())
                {
                    case ColorInterp.GCI_AlphaBand:
                        channelCount = 4;
                        hasAlpha = true;
                        bandMap[3] = band + 1;
                        continue;
                    case ColorInterp.GCI_BlueBand:
                        if (channelCount < 3)
                            channelCount = 3;
                        bandMap[0] = band + 1;
                        continue;
                    case ColorInterp.GCI_RedBand:
                        if (channelCount < 3)
                            channelCount = 3;
                        bandMap[2] = band + 1;
                        continue;
                    case ColorInterp.GCI_GreenBand:
                        if (channelCount < 3)
                            channelCount = 3;
                        bandMap[1] = band + 1;
                        continue;
                    // The colour table is kept so the palette can be copied after the format is
                    // chosen. hasPal makes a single-band raster 8bpp indexed.
                    case ColorInterp.GCI_PaletteIndex:
                        ct = rBand.GetRasterColorTable();
                        hasPal = true;
                        bandMap[0] = band + 1;
                        continue;
                    // Grey bands also set hasPal but leave ct null, so a single grey band becomes
                    // 8bpp indexed with the grey ramp built below.
                    case ColorInterp.GCI_GrayIndex:
                        hasPal = true;
                        bandMap[0] = band + 1;
                        continue;
                    // Example for two undefined bands: RasterCount is 2, so both bands set
                    // channelCount 2 and slot 3, and band 2 is the last written. hasAlpha then
                    // selects 32bpp ARGB with channelCount 4 and bandMap {1,1,1,2}. Band 1 fills
                    // blue, green and red, and band 2 is alpha.
                    case ColorInterp.GCI_Undefined:
                        // the undefined case is for bitmaps which have no
                        // color interp values specified.  We just continue
                        // to assume based on the number of bands.
                        hasAlpha = true;
                        if (dataset.RasterCount > 3)
                        {
                            channelCount = 4;
                            bandMap[3] = band + 1;
                        }
                        else if (dataset.RasterCount == 2)
                        {
                            // 2 band images treat the second band
                            // as alpha band.
                            channelCount = 2;
                            bandMap[3] = band + 1;
                        }
                        continue;
                }
                // Reached only for colour interpretations the switch does not list. The band is
                // put in its own slot when that slot is still zero.
                if (band < 4 && bandMap[band] == 0)
                {
                    if(channelCount < band)
                        channelCount = band;
                    bandMap[band] = band + 1;
                }
            }

            // A palette or gray image with one channel is read as 8bpp indexed. If channelCount is
            // not 1, the format is chosen by the branches below.
            if (hasPal && channelCount == 1)
            {
                if (channelCount == 1)
                {
                    eFormat = PixelFormat.Format8bppIndexed;
                    nDataType = DataType.GDT_Byte;
                    nPixelSpace = 1;
                }
            }
            else if (channelCount == 1)
            {
                // Single band without a palette. Wider data becomes 16bpp greyscale. Otherwise
                // bandMap slots 0 to 2 are still 1, so the one band fills blue, green and red of a
                // 24bpp pixel, giving a grey RGB image.
                if (raster_depth > 8)
                {
                    eFormat = PixelFormat.Format16bppGrayScale;
                    nDataType = DataType.GDT_Int16;
                    nPixelSpace = 2;
                }
                else
                {
                    eFormat = PixelFormat.Format24bppRgb;
                    channelCount = 3;
                    nDataType = DataType.GDT_Byte;
                    nPixelSpace = 3;
                }
            }
            else if (hasAlpha)
            {
                if (raster_depth > 8)
                {
                    eFormat = PixelFormat.Format64bppArgb;
                    nDataType = DataType.GDT_UInt16;
                    nPixelSpace = 8;
                    channelCount = 4;
                }
                else
                {
                    eFormat = PixelFormat.Format32bppArgb;
                    nDataType = DataType.GDT_Byte;
                    nPixelSpace = 4;
                    channelCount = 4;
                }
            }
            else
            {
                // Plain colour. The pixel is 48bpp (3 UInt16 channels) for deep rasters or 24bpp;
                // channelCount is 3 in both cases.
                if (raster_depth > 8)
                {
                    eFormat = PixelFormat.Format48bppRgb;
                    nDataType = DataType.GDT_UInt16;
                    nPixelSpace = 6;
                }
                else
                {
                    eFormat = PixelFormat.Format24bppRgb;
                    nDataType = DataType.GDT_Byte;
                    nPixelSpace = 3;
                }
                channelCount = 3;
            }

            // Used only to obtain a ColorPalette of the right size, since ColorPalette has no
            // public constructor. For 8bpp indexed the palette has 256 entries.
            Bitmap m_bitmap = new Bitmap(256, 256, eFormat);

            // Copy the palette
            if (hasPal && eFormat == PixelFormat.Format8bppIndexed)
            {
                if (ct != null)
                {
                    int nCount = ct.GetCount();
                    ColorPalette ct0 = m_bitmap.Palette;
                    for (int i = 0; i < nCount; i++)
                    {
                        ColorEntry ce = ct.GetColorEntry(i);
                        // GDAL colour entries hold red, green, blue and alpha in c1 to c4, while
                        // FromArgb takes alpha first, hence c4 leads. Entries past nCount keep the
                        // bitmap's default colours.
                        ct0.Entries[i] = System.Drawing.Color.FromArgb(ce.c4, ce.c1, ce.c2, ce.c3);
                    }
                    // Image.Palette returns a copy, so the edited copy itself is what is kept in
                    // Pal.
                    Pal = ct0;
                }
                else
                {
                    ColorPalette ct0 = m_bitmap.Palette;

                    // Without a colour table, index i maps to opaque grey (i,i,i). For example,
                    // index 128 shows as mid grey.
                    for (int i = 0; i < 256; i++)
                        ct0.Entries[i] = System.Drawing.Color.FromArgb(255, i, i, i);
                    Pal = ct0;

                }
            }


        }

        /// <summary>
        /// Чтение тайла изображения
        /// </summary>
        /// <param name="quadKey"> Кноопочная система Bing Maps </param>
        /// <param name="tryNumber"> Количество попыток чтения тайла </param>
        /// <returns> Оттайленное амображение </returns>
        public Bitmap getTileDirect(string quadKey, int tryNumber)
        {
            // Per-instance lock shared with getImageProperties, getImage and reprojectImage, so a
            // tile is never cut from a dataset that is being swapped or re-measured. Reentrancy
            // lets the inner lock and the retry recursion take it again.
            lock (this)
            {
                // A new zero-filled ARGB tile per call, so any part the read does not cover stays
                // transparent.
                Bitmap m_bitmap = new Bitmap(256, 256, PixelFormat.Format32bppArgb);
                if (Pal != null)
                    m_bitmap.Palette = Pal;

                // coor is treated as the tile's upper-left corner in the dataset's coordinate
                // units, and resolution as map units per tile pixel at the zoom given by the
                // quadkey's length.
                double[] coor = ProjectionSphericalMercator.getTileCoorFromQuadKey(quadKey);
                double resolution = ProjectionSphericalMercator.getLevelMsResolution(quadKey.Length);
                // Source pixel of the tile's upper-left corner, truncated toward zero. Example: a
                // corner at X 1000 with XResolution 10 and coor[0] 1500 gives imgX 50. Y is
                // measured downward from the top, so its resolution is taken as a magnitude.
                int imgX = (int)((coor[0] - XUpperLeftCorner) / XResolution);
                int imgY = (int)((YUpperLeftCorner - coor[1]) / Math.Abs(YResolution));

                // Source pixels covered by the 256 tile pixels. For example, a tile resolution of
                // 20 over a raster resolution of 10 gives 512 source pixels, which ReadRaster then
                // shrinks to 256.
                int tileWidth = (int)((256 * resolution) / XResolution);
                int tileHeight = (int)((256 * resolution) / Math.Abs(YResolution));
                // Tiles wholly outside the raster get the empty tile. A tile starting exactly at
                // XRasterSize or YRasterSize passes this test, then clips to zero width below and
                // is caught by the check inside the inner lock.
                if ((imgX + tileWidth <= 0) || imgX > XRasterSize || imgY + tileHeight <= 0 || imgY > YRasterSize)
                    return emptyBitmap;

                int resultTileWidth = 256;
                int resultTileHeight = 256;
                int resultTileImgX = 0;
                int resultTileImgY = 0;
                // Left clip. Example: with tileWidth 512 and imgX -128, the visible 384 source
                // pixels map to 384/512*256 = 192 tile pixels. They are drawn from tile x 64, and
                // the source read starts at column 0.
                if (imgX + tileWidth > 0 && imgX < 0)
                {
                    resultTileWidth = (int)((double)(tileWidth + imgX) / (double)tileWidth * resultTileWidth);
                    resultTileImgX = 256 - resultTileWidth;
                    tileWidth += imgX;
                    imgX = 0;
                }

                // Same clipping for the top edge: the tile's vertical offset and height shrink in
                // proportion to the rows above the raster.
                if (imgY + tileHeight > 0 && imgY < 0)
                {
                    resultTileHeight = (int)((double)(tileHeight + imgY) / (double)tileHeight * resultTileHeight);
                    resultTileImgY = 256 - resultTileHeight;
                    tileHeight += imgY;
                    imgY = 0;
                }

                // Right clip, scaling the already clipped width. Example: XRasterSize 1000, imgX
                // 800 and tileWidth 512 overshoot by 312. That leaves 200 source pixels and
                // 200/512*256 = 100 tile pixels.
                if (imgX + tileWidth > XRasterSize)
                {
                    resultTileWidth = (int)((double)(tileWidth - (imgX + tileWidth - XRasterSize)) / (double)tileWidth * resultTileWidth);
                    tileWidth -= (imgX + tileWidth - XRasterSize);
                }
                if (imgY + tileHeight > YRasterSize)
                {
                    resultTileHeight = (int)((double)(tileHeight - (imgY + tileHeight - YRasterSize)) / (double)tileHeight * resultTileHeight);
                    tileHeight -= (imgY + tileHeight - YRasterSize);
                }

                // Truncation in the clip scaling can shrink a sliver to zero pixels, and LockBits
                // or ReadRaster cannot take an empty rectangle.
                lock (this)
                {
                    if (resultTileWidth <= 0 || resultTileHeight <= 0)
                        return emptyBitmap;
                    // Only the clipped sub-rectangle is locked, so ReadRaster writes into the
                    // right place of the 256x256 tile and the rest stays transparent. The lock
                    // uses eFormat, which getBitmapBands set, while the bitmap itself is 32bpp
                    // ARGB; nPixelSpace and channelCount must match eFormat. When eFormat is the
                    // bitmap's own format, the whole tile is locked and ReadRaster starts at the
                    // sub-rectangle's offset instead, since Mono's libgdiplus writes a
                    // sub-rectangle so locked back to the tile's top left corner as well; a whole
                    // lock in another format would make the rest of the tile opaque. libgdiplus
                    // locks no bitmap in 8bpp indexed, so an indexed band is read into the first
                    // byte of each pixel of the whole tile, and that index is replaced by its
                    // colour in Pal.
                    bool indexed = eFormat == PixelFormat.Format8bppIndexed;
                    PixelFormat lockFormat = indexed ? m_bitmap.PixelFormat : eFormat;
                    int pixelSpace = indexed ? 4 : nPixelSpace;
                    Rectangle lockRect = lockFormat == m_bitmap.PixelFormat ? new Rectangle(0, 0, 256, 256) : new Rectangle(resultTileImgX, resultTileImgY, resultTileWidth, resultTileHeight);
                    BitmapData bmpData = m_bitmap.LockBits(lockRect, ImageLockMode.ReadWrite, lockFormat);
                    try
                    {
                        int wStride = bmpData.Stride;
                        // Points at the first tile pixel to fill. With a whole-tile lock,
                        // resultTileImgX 64 and 4-byte pixels, it starts 256 bytes into each row.
                        // With a sub-rectangle lock the offsets cancel to zero.
                        System.IntPtr Scan0 = bmpData.Scan0 + (resultTileImgY - lockRect.Y) * wStride + (resultTileImgX - lockRect.X) * pixelSpace;

                        // Resamples the tileWidth x tileHeight source window into the
                        // resultTileWidth x resultTileHeight buffer, stepping pixelSpace bytes per
                        // pixel and wStride per row. For byte samples, a band spacing of 1 puts
                        // the k-th band of bandMap at byte k of each pixel.
                        dataset.ReadRaster(imgX, imgY, tileWidth, tileHeight, Scan0, resultTileWidth, resultTileHeight, nDataType, channelCount, bandMap, pixelSpace, wStride, 1);
                        if (indexed)
                        {
                            // The 8-bit index sits in byte 0 of each 4-byte pixel. Writing the
                            // palette colour as one Int32 overwrites all four bytes, which on a
                            // little-endian machine gives the B,G,R,A layout of Format32bppArgb.
                            int[] colours = Pal.Entries.Select(c => c.ToArgb()).ToArray();
                            for (int y = 0; y < resultTileHeight; y++)
                                for (int x = 0; x < resultTileWidth; x++)
                                {
                                    int offset = y * wStride + x * 4;
                                    Marshal.WriteInt32(Scan0, offset, colours[Marshal.ReadByte(Scan0, offset)]);
                                }
                        }
                    }
                    catch (System.Exception)
                    {
                        // Starting from tryNumber 0, the call is retried with 1, 2 and 3, so up to
                        // four reads are made before the empty tile is returned. The retry runs
                        // inside the catch, before this call's finally unlocks its own bitmap, and
                        // builds a separate bitmap.
                        if (tryNumber < 3) //3 раза будем пытаться прочитать битмап
                        {
                            return getTileDirect(quadKey, ++tryNumber);
                        }
                        else return emptyBitmap;
                    }
                    finally
                    {
                        m_bitmap.UnlockBits(bmpData);
                        // The finally runs on success, on retry and on failure, so the bits are
                        // unlocked and the dataset's block cache flushed after every attempt.
                        dataset.FlushCache();
                    }
                }
                return m_bitmap;
            }
        }
        
        /// <summary>
        /// Чтение тайла изображения
        /// </summary>
        /// <param name="quadkey"> Ключ тайла </param>
        /// <param name="_srcProjection"> Проекция исходного растра </param>
        /// <returns> Оттайленное амображение </returns>
        public Bitmap readTileImage(string quadkey, ProjectionOsr _srcProjection)
        {
            // _srcProjection must be non-null, since Equals is called on it. After a reprojection,
            // getImageProperties reloads only the geotransform and size; Projection keeps its old
            // value because it is no longer null.
            Bitmap m_bitmap = null;
            // For a non-Mercator source, the dataset is replaced in place with a reprojected copy,
            // and the georeferencing is reloaded before tiling. Once converted, the dataset is not
            // reprojected again.
            if (!_srcProjection.Equals(ProjectionOsr.SphericalMercator) && !datasetReprojected)
            {
                reprojectImage(ref dataset, _srcProjection, ProjectionOsr.SphericalMercator);
                datasetReprojected = true;
                getImageProperties(dataset);
                m_bitmap = getTileDirect(quadkey, 0);
            }
            else
            {
                m_bitmap = getTileDirect(quadkey, 0);
            }
            return m_bitmap;

        }
        /// <summary>
        /// Подготовка изображения к аттайливанию
        /// </summary>
        /// <param name="path"> Путь к файлу </param>
        public void prepareImage(string path)
        {
            // Синхронизация потока
            lock (lockObject)
            {
                /// Получить имя файла
                image_full_name = path;
                ///  Открыть изображение
                this.openImage(path);
                /// Считать параметры изображения
                readImageProperties();
                /// Получить вид каналов изображения
                getBitmapBands();
                /// Проверяем наличие врменной директории
                if (!System.IO.Directory.Exists(temp_folder))
                    System.IO.Directory.CreateDirectory(temp_folder);
                            
                /// Проверяем Если проекция не Sperical Mercator 
                if (!Projection.Equals(ProjectionOsr.SphericalMercator))
                {
                    /// Перепроецируем данные и создаём виртуальный растр

                    reprojectImage(ref dataset, Projection, ProjectionOsr.SphericalMercator);
                    // Marks the dataset as converted, so a later readTileImage with a non-Mercator
                    // projection does not warp it a second time.
                    datasetReprojected = true;
                    /// Заново считываем информацию (из виртуального растра)
                    getImageProperties(dataset);
                    // The band layout is read again because the reprojected copy can differ from
                    // the source; the first path of reprojectImage adds an alpha band, for
                    // example.
                    getBitmapBands();
                }
                else /// Получить картинку исходнгого изображения
                    getImage(ref dataset, Projection);
            }
        }
        /// <summary>
        /// Завершение работы с растром
        /// </summary>
        public void finalizeImage()
        {
            // Only disposes the dataset. Copies written to the temporary folder stay until
            // removeTempFile or removeTempFiles deletes them.
            closeImage();
        }

        #endregion   

        /// <summary>
        /// Функция тестирования открытия растра
        /// </summary>
        /// <param name="path"></param>
        /// <param name="quadKey"></param>
        /// <param name="_srcProjection"></param>
        /// <returns></returns>
        public Bitmap readImageTest(string path, string quadKey, ProjectionOsr _srcProjection)
        {
            try
            {
                // Runs the full open, measure, band selection and single-tile read sequence. Any
                // exception is printed and turned into a null result, and in that case the dataset
                // is not closed.
                this.openImage(path);
                readImageProperties();
                getBitmapBands();
                Bitmap bmp = readTileImage(quadKey, _srcProjection);
                // Closes whatever dataset the field holds by now, which is the reprojected copy if
                // readTileImage converted it.
                this.closeImage();
                return bmp;
            }
            catch (System.Exception ex)
            {
                Console.WriteLine("Reading image error: " + ex.Message);
                return null;
            }
        }
        /// <summary>
        /// Чтение параметров растра из файла
        /// </summary>
        /// <param name="path"></param>
        public void readImageProperties(string path)
        {
            // Opens a separate, non-shared dataset only to fill the georeferencing properties; the
            // dataset field is left unchanged. A path GDAL cannot open ends in the catch and is
            // only printed.
            try
            {
                // Регистрируем все драйверы
                Gdal.AllRegister();
                Ogr.RegisterAll();
                // Пробуем открыть наш файл
                Dataset ds = Gdal.Open(path, Access.GA_ReadOnly);
                Driver dri = ds.GetDriver();
                // Only the Driver wrapper is disposed here; the local dataset is never disposed
                // explicitly.
                dri.Dispose();

                getImageProperties(ds);
            }
            catch (System.Exception ex)
            {
                Console.WriteLine("Reading image properties error: " + ex.Message);
            }
        }

        /// <summary>
        /// Чтение всего растра в bitmap
        /// </summary>
        /// <param name="path"></param>
        /// <param name="_srcProjection"></param>
        /// <returns></returns>
        public Bitmap readImage(string path, ProjectionOsr _srcProjection)
        {
            // Reads a whole raster at native size into one bitmap. As a side effect,
            // getImageProperties overwrites the instance's geotransform and size, which supply the
            // read extent.
            try
            {
                Bitmap bmp = null;
                // Регистрируем все драйверы
                Gdal.AllRegister();
                Ogr.RegisterAll();
                // Пробуем открыть наш файл
                Dataset ds = Gdal.Open(path, Access.GA_ReadOnly);
                Driver dri = ds.GetDriver();
                dri.Dispose();
                 
                // Создаём виртальный растр если проекция изображения не лименно SphericalMarcator
                if (!_srcProjection.Equals(ProjectionOsr.SphericalMercator))
                {
                    // reprojectImage replaces the local ds with the warped copy and raises
                    // progress events, so the size read next is that of the reprojected raster.
                    reprojectImage(ref ds, _srcProjection, ProjectionOsr.SphericalMercator);
                    getImageProperties(ds);
                    bmp = getBitmapDirect(ds,0, 0, XRasterSize, YRasterSize, XRasterSize, YRasterSize);
                }
                else
                {
                    getImageProperties(ds);
                    bmp = getBitmapDirect(ds, 0, 0, XRasterSize, YRasterSize, XRasterSize, YRasterSize);
                }

                return bmp;
            }
            catch (System.Exception ex)
            {
                Console.WriteLine("Reading image error: " + ex.Message);
                return null;
            }
        }
        /// <summary>
        /// Получение bitmap из das
        /// </summary>
        /// <param name="xOff"></param>
        /// <param name="yOff"></param>
        /// <param name="width"></param>
        /// <param name="height"></param>
        /// <param name="imageWidth"></param>
        /// <param name="imageHeight"></param>
        /// <returns></returns>
        private static Bitmap getBitmapDirect(   Dataset ds,
                                                int xOff, 
                                                int yOff, 
                                                int width, 
                                                int height, 
                                                int imageWidth, 
                                                int imageHeight)
        {
            // Static counterpart of getBitmapBands that keeps its band layout in locals, so
            // instance state is untouched. The logic matches, except that for two undefined bands
            // it writes slot 1 instead of slot 3.
            if (ds.RasterCount == 0)
                return null;

            int nBandCount = 1;
            int[] anBandList = new int[4] { 1, 1, 1, 1 };
            int raster_depth = 8;
            ColorTable colorTable = null;
            bool hasAlpha = false;
            bool hasPal = false;
            for (int band = 0; band < ds.RasterCount; band++)
            {
                Band rBand = ds.GetRasterBand(band + 1);
                if (Gdal.GetDataTypeSize(rBand.DataType) > 8)
                    raster_depth = 16;
                switch (rBand.GetRasterColorInterpretation())
                {
                    case ColorInterp.GCI_AlphaBand:
                        nBandCount = 4;
                        hasAlpha = true;
                        anBandList[3] = band + 1;
                        continue;
                    case ColorInterp.GCI_BlueBand:
                        if (nBandCount < 3)
                            nBandCount = 3;
                        anBandList[0] = band + 1;
                        continue;
                    case ColorInterp.GCI_RedBand:
                        if (nBandCount < 3)
                            nBandCount = 3;
                        anBandList[2] = band + 1;
                        continue;
                    case ColorInterp.GCI_GreenBand:
                        if (nBandCount < 3)
                            nBandCount = 3;
                        anBandList[1] = band + 1;
                        continue;
                    case ColorInterp.GCI_PaletteIndex:
                        colorTable = rBand.GetRasterColorTable();
                        hasPal = true;
                        anBandList[0] = band + 1;
                        continue;
                    case ColorInterp.GCI_GrayIndex:
                        hasPal = true;
                        anBandList[0] = band + 1;
                        continue;
                    case ColorInterp.GCI_Undefined:
                        // the undefined case is for bitmaps which have no
                        // color interp values specified.  We just continue
                        // to assume based on the number of bands.
                        hasAlpha = true;
                        if (ds.RasterCount > 3)
                        {
                            nBandCount = 4;
                            anBandList[3] = band + 1;
                        }
                        else if (ds.RasterCount == 2)
                        {
                            // 2 band images treat the second band
                            // as alpha band.
                            nBandCount = 2;
                            anBandList[1] = (1); /* yes 1 */
                        }
                        continue;
                }
                if (band < 4 && anBandList[band] == 0)
                {
                    if (nBandCount < band)
                        nBandCount = band;
                    anBandList[band] = band + 1;
                }
            }

            PixelFormat eFormat;
            DataType nDataType;
            int nPixelSpace;
            
            // As in getBitmapBands, a palette or gray image is 8bpp indexed only when it has one
            // band; with an alpha band it is read as ARGB below.
            if (hasPal && nBandCount == 1)
            {
                eFormat = PixelFormat.Format8bppIndexed;
                nDataType = DataType.GDT_Byte;
                nPixelSpace = 1;
            }
            else if (nBandCount == 1)
            {
                if (raster_depth > 8)
                {
                    eFormat = PixelFormat.Format16bppGrayScale;
                    nDataType = DataType.GDT_Int16;
                    nPixelSpace = 2;
                }
                else
                {
                    eFormat = PixelFormat.Format24bppRgb;
                    nBandCount = 3;
                    nDataType = DataType.GDT_Byte;
                    nPixelSpace = 3;
                }
            }
            else if (hasAlpha)
            {
                if (raster_depth > 8)
                {
                    eFormat = PixelFormat.Format64bppArgb;
                    nDataType = DataType.GDT_UInt16;
                    nPixelSpace = 8;
                    nBandCount = 4;
                }
                else
                {
                    eFormat = PixelFormat.Format32bppArgb;
                    nDataType = DataType.GDT_Byte;
                    nPixelSpace = 4;
                    nBandCount = 4;
                }
            }
            else
            {
                if (raster_depth > 8)
                {
                    eFormat = PixelFormat.Format48bppRgb;
                    nDataType = DataType.GDT_UInt16;
                    nPixelSpace = 6;
                }
                else
                {
                    eFormat = PixelFormat.Format24bppRgb;
                    nDataType = DataType.GDT_Byte;
                    nPixelSpace = 3;
                }
                nBandCount = 3;
            }
            
            // The bitmap has the requested output size. When width and height differ from
            // imageWidth and imageHeight, ReadRaster resamples to fit.
            Bitmap m_bitmap = new Bitmap(imageWidth, imageHeight, eFormat);
            // Copy the palette
            if (hasPal && eFormat == PixelFormat.Format8bppIndexed)
            {
                if (colorTable != null)
                {
                    int nCount = colorTable.GetCount();
                    ColorPalette ct0 = m_bitmap.Palette;
                    for (int i = 0; i < nCount; i++)
                    {
                        ColorEntry ce = colorTable.GetColorEntry(i);
                        ct0.Entries[i] = Color.FromArgb(ce.c4, ce.c1, ce.c2, ce.c3);
                    }
                    m_bitmap.Palette = ct0;
                }
                else
                {
                    ColorPalette ct0 = m_bitmap.Palette;
                    for (int i = 0; i < 256; i++)
                        ct0.Entries[i] = System.Drawing.Color.FromArgb(255, i, i, i);
                    m_bitmap.Palette = ct0;
                }
            }
            // Locks the whole bitmap in its own format, so ReadRaster writes straight into the
            // bitmap memory with the pixel spacing chosen above.
            BitmapData bmpData = m_bitmap.LockBits(new Rectangle(0, 0, imageWidth, imageHeight), ImageLockMode.ReadWrite, eFormat);
            try
            {
                int wStride = bmpData.Stride;
                System.IntPtr Scan0 = bmpData.Scan0;
                ds.ReadRaster(xOff, yOff, width, height, Scan0, imageWidth, imageHeight, nDataType, nBandCount, anBandList, nPixelSpace, wStride, 1);
            }
            catch (System.Exception)
            {
                // A failed read yields null, and the finally still unlocks the bitmap before
                // returning.
                return null;
            }
            finally
            {
                m_bitmap.UnlockBits(bmpData);
            }
            return m_bitmap;
        }

        private void getImageProperties(Dataset ds)
        {
            // Shares the instance lock with getTileDirect, so a tile never sees a half-updated set
            // of corner, resolution and size values.
            lock (this)
            {
                if (ds == null)
                    return;
                XRasterSize = ds.RasterXSize;
                YRasterSize = ds.RasterYSize;

                double[] adfGeoTransform = new double[6];
                // GDAL geotransform order: 0 is the top-left x, 1 the pixel width, 2 the row
                // rotation, 3 the top-left y, 4 the column rotation, 5 the pixel height. Example:
                // a corner at (500000, 6000000) with 10-unit north-up pixels gives {500000, 10, 0,
                // 6000000, 0, -10}.
                ds.GetGeoTransform(adfGeoTransform);


                XUpperLeftCorner = adfGeoTransform[0];
                YUpperLeftCorner = adfGeoTransform[3];

                XRotation = adfGeoTransform[2];
                YRotation = adfGeoTransform[4];

                XResolution = adfGeoTransform[1];
                YResolution = adfGeoTransform[5];

                try
                {
                    // Filled only while empty, from the dataset's WKT or, when that is empty, from
                    // the first line of a .prj next to the file. Any exception while building it
                    // leaves Projection null.
                    if (Projection == null)
                    {
                        if ((ds.GetProjectionRef() != null) && ds.GetProjectionRef() != "")
                            Projection = new ProjectionOsr(ProjectionOsr.DefType.PRJFILE, ds.GetProjectionRef());
                        else
                            Projection = new ProjectionOsr(ProjectionOsr.DefType.PRJFILE, readProjFile(ds.GetDescription()));
                    }
                }
                catch (System.Exception)
                {
                    Projection = null;
                }
            }
        }

        /// <summary>
        /// GDAL progress callback. Complete runs from 0 to 1, and Data carries the string passed to
        /// CreateCopy or BuildOverviews, such as "2 generating overviews". Example: Complete 0.5
        /// with that string and steps 3 raises an event for step 2 of 3 at 50 percent.
        /// </summary>
        public int SampleDelegateMethod(double Complete, System.IntPtr Message, System.IntPtr Data)
        {
            Console.Write("Processing ... " + (Complete * 100) + "% Completed.");
            if (Message != System.IntPtr.Zero)
                Console.Write(" Message:" + System.Runtime.InteropServices.Marshal.PtrToStringAnsi(Message));
            if (Data != System.IntPtr.Zero)
                Console.Write(" Data:" + System.Runtime.InteropServices.Marshal.PtrToStringAnsi(Data) + " " + image_full_name + " steps:" + steps);
            Console.WriteLine("");

            int step = 1;
            string action = System.Runtime.InteropServices.Marshal.PtrToStringAnsi(Data);
            // Takes the leading digit of the callback string as the step number. A non-digit first
            // character yields step 0, because TryParse sets its out value to 0 on failure.
            int.TryParse(action.Substring(0,1), out step);

            OnRasterImageReaderProgress(this, new ReaderProgressEventArgs(image_full_name, steps, step, (int)(Complete * 100)));
            
            // A non-zero return tells GDAL to continue; returning 0 would cancel the copy or
            // overview build.
            return 1;
        }
        /// <summary>
        /// For rasters already in Spherical Mercator. A GeoTIFF is used as is; any other format is
        /// copied and _ds is replaced by the copy. The driver check reads the dataset field, while
        /// the copy reads _ds; prepareImage passes the field by reference, so both name the same
        /// dataset there.
        /// </summary>
        public void getImage(ref Dataset _ds, ProjectionOsr _srcProjection)
        {
            lock (this)
            {
                string tiff_temp_name = string.Empty;
                try
                {
                    if (dataset == null)
                        throw new Exception("Dataset not initializated!!");

                    // Определяем что за драйвер
                    bool isGeotiff = dataset.GetDriver().ShortName == "GTiff";

                    if (isGeotiff)
                    {
                        // Мы и так создали tiff
                        return;
                    }
                    else// В противном случае копируем растр во временную директорию
                    {
                        SpatialReference src = new SpatialReference("");
                        src.ImportFromProj4(_srcProjection.Proj4);
                        string srcWKTwithEpsgCode;
                        src.ExportToWkt(out srcWKTwithEpsgCode);

                        // Считываем путь к растру без расширения                     
                        tiff_temp_name = System.IO.Path.GetFileNameWithoutExtension(_ds.GetDescription());
                        string uname = string.Empty;
                        Random rnd = new Random();
                        // Eight random lowercase letters make the temporary name unique.
                        // Next excludes the z code, so the letters run from 'a' to 'y'.
                        for (int i = 0; i < 8; i++)
                            uname += Convert.ToChar(rnd.Next(ConstantsAscii.ASCII_LOWERCASE_A, ConstantsAscii.ASCII_LOWERCASE_Z));
                        tiff_temp_name += ("_" + uname);

                        // MEM keeps the copy in memory, so the path only names it. The GTiff
                        // driver writes an actual file at that path in the temporary folder.
                        Driver mem = Gdal.GetDriverByName("MEM");

                        Driver gtiff = Gdal.GetDriverByName("GTiff");
                        Dataset result_ds = null;
                        string[] options = new string[] { "COMPRESS=LZW" };
                        // Rasters up to 8192 x 8192 = 67,108,864 pixels are first tried in memory.
                        // Example: 10000 x 7000 = 70,000,000 pixels goes straight to an
                        // LZW-compressed GeoTIFF on disk.
                        if (dataset.RasterXSize * dataset.RasterYSize <= 8192 * 8192)
                        {
                            try
                            {
                                // If the in-memory copy throws for any reason, the same data is
                                // written as a compressed GeoTIFF at the same path instead.
                                result_ds = mem.CreateCopy(temp_folder + "\\" + tiff_temp_name + ".btif", _ds, 0, null, new Gdal.GDALProgressFuncDelegate(SampleDelegateMethod), "1 reading raster data");
                            }
                            catch (System.Exception)
                            {
                                result_ds = gtiff.CreateCopy(temp_folder + "\\" + tiff_temp_name + ".btif", _ds, 0, options, new Gdal.GDALProgressFuncDelegate(SampleDelegateMethod), "1 reading raster data");
                            }
                        }
                        else
                        {
                            result_ds = gtiff.CreateCopy(temp_folder + "\\" + tiff_temp_name + ".btif", _ds, 0, options, new Gdal.GDALProgressFuncDelegate(SampleDelegateMethod), "1 reading raster data");
                        }
                        _ds = result_ds;
                    }
                }
                catch (System.Exception ex)
                {
                    // Rethrows as a plain Exception that carries only the original message.
                    throw new Exception(ex.Message);
                }
            }
        }
        /// <summary>
        /// Warps _ds from the source to the target projection and replaces it with the result,
        /// disposing the original. Rasters that already carry transparency (RGBA, or a single
        /// palette band) and rasters over the size threshold take a single warp and copy. Others
        /// get an opaque alpha band first, overviews, and a second copy, reported as three progress
        /// steps.
        /// </summary>
        public void reprojectImage(ref Dataset _ds, ProjectionOsr _srcProjection, ProjectionOsr _tgtProjection)
        {
            lock (this)
            {
                string tiff_temp_name = string.Empty;
                try
                {
                    if (_ds == null)
                        throw new Exception("Dataset not initializated!!");
                    SpatialReference src = new SpatialReference("");
                    src.ImportFromProj4(_srcProjection.Proj4);
                    string srcWKTwithEpsgCode;
                    src.ExportToWkt(out srcWKTwithEpsgCode);

                    SpatialReference tgt = new SpatialReference("");
                    tgt.ImportFromProj4(_tgtProjection.Proj4);
                    string tgtWKTwithEpsgCode;
                    tgt.ExportToWkt(out tgtWKTwithEpsgCode);

                    // The intermediate copy is named with suffix "_1" and the result without it;
                    // both sit in the temporary folder under the same random base name.
                    string skipNoSource = Gdal.GetConfigOption("SKIP_NOSOURCE", null);
                    tiff_temp_name = System.IO.Path.GetFileNameWithoutExtension(_ds.GetDescription());
                    string uname = string.Empty;
                    Random rnd = new Random();
                    for (int i = 0; i < 8; i++)
                        uname += Convert.ToChar(rnd.Next(ConstantsAscii.ASCII_LOWERCASE_A, ConstantsAscii.ASCII_LOWERCASE_Z));
                    tiff_temp_name += ("_" + uname);

                    bool transparentInfo = false;
                    // Four bands whose last is alpha, or one palette band, already carry
                    // transparency, so no alpha band needs to be added.
                    if (_ds.RasterCount == 4)
                    {
                        if (_ds.GetRasterBand(_ds.RasterCount).GetColorInterpretation() == ColorInterp.GCI_AlphaBand)
                            transparentInfo = true;
                    }
                    else if (_ds.RasterCount == 1)
                    {
                        if (_ds.GetRasterBand(_ds.RasterCount).GetColorInterpretation() == ColorInterp.GCI_PaletteIndex)
                            transparentInfo = true;
                    }
                    Driver gdriver = Gdal.GetDriverByName("GTiff");
                    Driver mdriver = Gdal.GetDriverByName("MEM");

                    bool bigRaster = false;
                    // Same pixel-count threshold as getImage, 8192 x 8192; larger rasters skip the
                    // in-memory stages.
                    if (_ds.RasterXSize * _ds.RasterYSize > 8192 * 8192)
                        bigRaster = true;

                    string[] options = null;
                        
                    if (!transparentInfo && !bigRaster)
                    {
                        steps = 3;

                        // A warp from the source system to itself yields a VRT on which an extra
                        // band can be added without touching the source file. That new byte band
                        // is marked as alpha.
                        Dataset warpedVrt = Gdal.AutoCreateWarpedVRT(_ds, srcWKTwithEpsgCode, srcWKTwithEpsgCode,
                            ResampleAlg.GRA_NearestNeighbour, 1d);
                        _ds.Dispose();
                        warpedVrt.AddBand(DataType.GDT_Byte, null);
                        Band bAlpha = warpedVrt.GetRasterBand(warpedVrt.RasterCount);
                        bAlpha.SetColorInterpretation(ColorInterp.GCI_AlphaBand);

                        Dataset ds = null;
                        if (!bigRaster)
                        {
                            try
                            {
                                options = null;
                                // Materialises the VRT with its new alpha band in memory, falling
                                // back to a compressed GeoTIFF when that fails. This is progress
                                // step 1.
                                ds = mdriver.CreateCopy(temp_folder + "\\" + tiff_temp_name + "_1.btif",
                            warpedVrt, 0, options, new Gdal.GDALProgressFuncDelegate(SampleDelegateMethod), "1 reading raster data");
                            }
                            catch (System.Exception)
                            {
                                options = new string[] { "COMPRESS=LZW" };

                                ds = gdriver.CreateCopy(temp_folder + "\\" + tiff_temp_name + "_1.btif",
                            warpedVrt, 0, options, new Gdal.GDALProgressFuncDelegate(SampleDelegateMethod), "1 reading raster data");
                            }
                        }
                        else
                        {
                            options = new string[] { "COMPRESS=LZW" };

                            ds = gdriver.CreateCopy(temp_folder + "\\" + tiff_temp_name + "_1.btif",
                            warpedVrt, 0, options, new Gdal.GDALProgressFuncDelegate(SampleDelegateMethod), "1 reading raster data");
                        }
                        



                        Dataset ds1 = null;
                        // Four bands (RGB plus the added alpha) or two (grey plus the added
                        // alpha): the added band is filled with 255, making every source pixel
                        // opaque before the real warp.
                        if (ds.RasterCount == 4)
                            ds.GetRasterBand(4).Fill(255, 0);
                        else if (ds.RasterCount == 2)
                            ds.GetRasterBand(2).Fill(255, 0);
                        // Warps the opaque copy into the target system with nearest-neighbour
                        // sampling and a maximum error of one pixel. The alpha band marks which
                        // output pixels come from the source.
                        ds1 = Gdal.AutoCreateWarpedVRT(ds, srcWKTwithEpsgCode, tgtWKTwithEpsgCode, ResampleAlg.GRA_NearestNeighbour, 1d);
                        // Overviews at 2x, 4x and 8x reduction let later tile reads at small zooms
                        // use pre-shrunk data; this is progress step 2.
                        ds1.BuildOverviews("NEAREST", new int[] { 2, 4, 8 }, new Gdal.GDALProgressFuncDelegate(SampleDelegateMethod), "2 generating overviews");
                        Dataset result_ds = null;
                        if (!bigRaster)
                        {
                            try
                            {
                                options = null;
                                // The final copy, progress step 3, becomes the new dataset. It is
                                // in memory unless the fallback wrote it as a GeoTIFF.
                                result_ds = mdriver.CreateCopy(temp_folder + "\\" + tiff_temp_name + ".btif", ds1, 0, options, new Gdal.GDALProgressFuncDelegate(SampleDelegateMethod), "3 re-projecting raster data");
                            }
                            catch (System.Exception)
                            {
                                options = new string[] { "COMPRESS=LZW" };
                                result_ds = gdriver.CreateCopy(temp_folder + "\\" + tiff_temp_name + ".btif", ds1, 0, options, new Gdal.GDALProgressFuncDelegate(SampleDelegateMethod), "3 re-projecting raster data");
                            }
                        }
                        else
                        {
                            options = new string[] { "COMPRESS=LZW" };
                            result_ds = gdriver.CreateCopy(temp_folder + "\\" + tiff_temp_name + ".btif", ds1, 0, options, new Gdal.GDALProgressFuncDelegate(SampleDelegateMethod), "3 re-projecting raster data");
                        }
                        // The VRT reading the intermediate copy is disposed before that copy, and
                        // the copy before its "_1" files are deleted, so no file is still held
                        // open when removed.
                        ds1.Dispose();
                        ds.Dispose();
                        removeTempFile(temp_folder + "\\" + tiff_temp_name + "_1.btif");
                        warpedVrt.Dispose();
                        _ds = result_ds;
                    }
                    else
                    {
                        // Single warp straight to the target system. The "_1" copy made from it is
                        // itself the result and is not deleted here; steps keeps whatever value it
                        // already had.
                        Dataset warpedVrt = Gdal.AutoCreateWarpedVRT(_ds, srcWKTwithEpsgCode, tgtWKTwithEpsgCode, 
                            ResampleAlg.GRA_NearestNeighbour, 1d);
                          _ds.Dispose();

                        Dataset ds = null;
                        if (!bigRaster)
                        {
                            try
                            {
                                options = null;
                                ds = mdriver.CreateCopy(temp_folder + "\\" + tiff_temp_name + "_1.btif",
                            warpedVrt, 0, options, new Gdal.GDALProgressFuncDelegate(SampleDelegateMethod), "1 reading raster data");
                            }
                            catch (System.Exception)
                            {
                                options = new string[] { "COMPRESS=LZW" };
                                ds = gdriver.CreateCopy(temp_folder + "\\" + tiff_temp_name + "_1.btif",
                            warpedVrt, 0, options, new Gdal.GDALProgressFuncDelegate(SampleDelegateMethod), "1 reading raster data");
                            }
                        }
                        else
                        {
                            options = new string[] { "COMPRESS=LZW" };

                            ds = gdriver.CreateCopy(temp_folder + "\\" + tiff_temp_name + "_1.btif",
                            warpedVrt, 0, options, new Gdal.GDALProgressFuncDelegate(SampleDelegateMethod), "1 reading raster data");
                        }

                        _ds = ds;
                    }
                }
                catch (System.Exception ex)
                {
                    // On any failure, both the intermediate and the result files for this name are
                    // deleted before the message is rethrown.
                    if (tiff_temp_name != string.Empty)
                    {
                        removeTempFile(temp_folder + "\\" + tiff_temp_name + "_1.btif");
                        removeTempFile(temp_folder + "\\" + tiff_temp_name + ".btif");
                    }
                    throw new Exception(ex.Message);
                }
            }
        }
        /// <summary>
        /// Deletes every file in the temporary folder. Files that cannot be deleted, such as
        /// GeoTIFF copies still held by an open dataset, are reported on the console, and the loop
        /// goes on.
        /// </summary>
        public void removeTempFiles()
        {
            if (System.IO.Directory.Exists(temp_folder))
            {
                string[] fullnames = System.IO.Directory.GetFiles(temp_folder);
                for (int l = 0; l < fullnames.Length; l++)
                {
                    try
                    {
                        System.IO.FileInfo f = new System.IO.FileInfo(fullnames[l]);
                        f.Delete();
                    }
                    catch (System.Exception)
                    {
                        Console.WriteLine(fullnames[l] + " is in use");
                    }
                }
            }
        }
        /// <summary>
        /// Only the name without extension is used, matched as name.* inside the temporary folder.
        /// Example: map_qfkeabcx_1.btif matches both map_qfkeabcx_1.btif and a sidecar such as
        /// map_qfkeabcx_1.btif.aux.xml.
        /// </summary>
        public void removeTempFile(string file_name)
        {
            string tfile_name = System.IO.Path.GetFileNameWithoutExtension(file_name);
            if (System.IO.Directory.Exists(temp_folder))
            {
                string[] fullnames = System.IO.Directory.GetFiles(temp_folder, tfile_name + ".*");
                for (int l = 0; l < fullnames.Length; l++)
                {
                    try
                    {
                        System.IO.FileInfo f = new System.IO.FileInfo(fullnames[l]);
                        f.Delete();
                    }
                    catch (System.Exception)
                    {
                        Console.WriteLine(fullnames[l] + " is in use");
                    }
                }
            }
        }

        /// <summary>
        /// Проверка проекции
        /// </summary>
        /// <param name="file_name"></param>
        /// <param name="_srcProjection"></param>
        /// <returns></returns> 
        public static OperationResult checkProjection(string file_name, ProjectionOsr _srcProjection)
        {
            // Returns FORMATERROR when GDAL cannot open the file. Otherwise it projects the
            // raster's four corners into Spherical Mercator and returns OVERFLOW if any corner is
            // out of range or anything throws, and SUCCESS otherwise.
            Dataset ds;
            try
            {
                // Регистрируем все драйверы
                Gdal.AllRegister();
                Ogr.RegisterAll();
                // Пробуем открыть наш файл
                ds = Gdal.Open(file_name, Access.GA_ReadOnly);
                Driver dri = ds.GetDriver();
                dri.Dispose();
                if (ds == null)
                    throw new Exception("Dataset not initializated!!");
            }
            catch (System.Exception)
            {
                return OperationResult.FORMATERROR;
            }
            try
            {
                

                // Создаём SpatialReference для границ холста (SphericalMarcator)
                SpatialReference dst_srs = new SpatialReference("");
                SpatialReference wgs84_wkt = new SpatialReference("");
                dst_srs.ImportFromEPSG(3785);
                wgs84_wkt.ImportFromProj4(_srcProjection.Proj4);
                string wgs84_wkt_str;
                wgs84_wkt.ExportToWkt(out wgs84_wkt_str);

                string dst_srs_SphericalMercator;
                dst_srs.ExportToWkt(out dst_srs_SphericalMercator);

                double[] adf = new double[6];
                // The corners come straight from the geotransform's origin and pixel sizes; the
                // rotation terms are not used.
                ds.GetGeoTransform(adf);
                double adfXRes = adf[1];
                double adfYRes = adf[5];
                double adfUlx = adf[0];
                double adfUly = adf[3];
                int imgWidth = ds.RasterXSize;
                int imgHeight = ds.RasterYSize;

                Dataset vrt = Gdal.AutoCreateWarpedVRT(ds, wgs84_wkt_str, dst_srs_SphericalMercator, ResampleAlg.GRA_Bilinear, 0);
                ds.Dispose();

                // Corners in order: top-left, top-right, bottom-right, bottom-left. Example:
                // origin (0, 0), pixel sizes 10 and -10, and a 100 x 50 raster give (0,0),
                // (1000,0), (1000,-500) and (0,-500).
                List<Coordinate> df = new List<Coordinate>{
                                                        new Coordinate(adfUlx , adfUly),					                               
					                                      new Coordinate(adfUlx + imgWidth * adfXRes, adfUly),
					                                      new Coordinate(adfUlx + imgWidth * adfXRes, adfUly + adfYRes * imgHeight),
					                                      new Coordinate(adfUlx , adfUly + adfYRes * imgHeight)
				                                        };

                ds = vrt;
                vrt.Dispose();

                bool isCoorInEpsg = true;
                // Stops at the first corner that fails the range test.
                for (int i = 0; i < df.Count; i++)
                {
                    isCoorInEpsg = checkCoorProjection(df[i], _srcProjection);

                    if (!isCoorInEpsg)
                        return OperationResult.OVERFLOW;
                }
                return OperationResult.SUCCESS;
            }
            catch (System.Exception)
            {
                return OperationResult.OVERFLOW;
            }
        }
        /// <summary>
        /// Projects one point, with z set to 0, from srcProj into Spherical Mercator. Any exception
        /// during conversion counts as out of range.
        /// </summary>
        private static bool checkCoorProjection(Coordinate coor, ProjectionOsr srcProj)
        {
            try
            {
                ProjectionConverter ctc = new ProjectionConverter(srcProj, ProjectionOsr.SphericalMercator);
                double[] d = new double[3] { coor.X, coor.Y, 0 };
                d = ctc.convert(d);

                // Accepts a point when its projected X is within ±2E7 map units, close to the
                // Mercator half-width. The second operand applies the same limit to Y.
                return !((Math.Abs(d[0]) > 2E7) || (Math.Abs(d[1]) > 2E7));
            }
            catch (System.Exception)
            {
                return false;
            }
        }
        /// <summary>
        /// Reads only the first line of the sidecar .prj and returns null on any failure.
        /// String.Replace swaps every occurrence of the extension text in the path. A path without
        /// an extension has an empty ext, Replace throws on that, and the result is null.
        /// </summary>
        private static string readProjFile(string file_path)
        {
            try
            {
                string wkt;
                string ext = System.IO.Path.GetExtension(file_path);
                using (System.IO.StreamReader sr = System.IO.File.OpenText((file_path).Replace(ext, ".prj")))
                {
                    wkt = sr.ReadLine();
                }
                return wkt;
            }
            catch (System.Exception)
            {
                return null;
            }
        }
       
        /// <summary>
        /// ВЫЯВЛЯЕТ ПРОЗРАЧНОСТЬ !!! ВЫЯВЛЯЕТ ПРОБЛЕМЫ ВОЗНИКАЮЩИЕ ИЗ-ЗА УСТАРЕВШЕЙ ТЕХНОЛОГИИ BITMAP
        /// Требуется для устранения этих проблем авторисовать битмап!!!
        /// </summary>
        /// <param name="img"></param>
        /// <param name="px_bbox"></param>
        [Obsolete]
        private static void getTransparency(Bitmap img, List<int[]> px_bbox)
        {
            // Builds the projected image footprint from the four pixel corners. The difference
            // from the full image rectangle is the area outside the footprint, whose pixels are
            // then adjusted.
            Polygon bboxPol = new Polygon(new Coordinate[]{ new Coordinate(px_bbox[0][0], px_bbox[0][1]), 
                                                            new Coordinate(px_bbox[1][0], px_bbox[1][1]), 
                                                            new Coordinate(px_bbox[2][0], px_bbox[2][1]), 
                                                            new Coordinate(px_bbox[3][0], px_bbox[3][1]), 
                                                            new Coordinate(px_bbox[0][0], px_bbox[0][1])});
            
            int imgMaxWidth = px_bbox.Max(l => l[0]);
            int imgMaxHeight = px_bbox.Max(l => l[1]);
            Polygon imgPol = new Polygon(new Coordinate[]{ new Coordinate(0, imgMaxHeight), 
                                                            new Coordinate(imgMaxWidth, imgMaxHeight), 
                                                            new Coordinate(imgMaxWidth, 0), 
                                                            new Coordinate(0, 0), 
                                                            new Coordinate(0, imgMaxHeight)});

            
            IGeometry diff = imgPol.Difference(bboxPol);

            // Each piece of the difference is scanned over its whole bounding envelope, so pixels
            // of the envelope that lie inside the footprint are visited too.
            for (int i = 0; i < diff.NumGeometries; i++)
            {
                int xmin = (int)diff.GetGeometryN(i).Envelope.Minimum.X;
                int ymin = (int)diff.GetGeometryN(i).Envelope.Minimum.Y;
                int xmax = (int)diff.GetGeometryN(i).Envelope.Maximum.X;
                int ymax = (int)diff.GetGeometryN(i).Envelope.Maximum.Y;

                for (int w = xmin; w < xmax; w++)
                    for (int h = ymin; h < ymax; h++)
                    {
                        System.Drawing.Color col = img.GetPixel(w, h);
                        // Near-black pixels (each channel below 2) become fully transparent, and
                        // any other pixel that is not already opaque is made opaque.
                        if (col.R < 2 && col.G < 2 && col.B < 2)
                        {
                            System.Drawing.Color recoloured = System.Drawing.Color.FromArgb(0, col);
                            img.SetPixel(w, h, recoloured);
                        }
                        else if(col.A != 255)
                        {
                            System.Drawing.Color recoloured = System.Drawing.Color.FromArgb(255, col);
                            img.SetPixel(w, h, recoloured);
                        }
                    }
            }
        }

        /// <summary>
        /// Устаревший метод, пользуйтесь перепроецированием растра стандартным GDALом
        /// </summary>
        /// <param name="ct"></param>
        /// <returns></returns>
        [Obsolete]
        private List<double[]> getProjectedBbox(CoordinateTransformation ct)
        {
            // Transforms the four raster corners through ct, top-left first and then clockwise.
            // TransformPoint writes each result into its array.
            List<double[]> projectedBbox = new List<double[]>();
            double x1 = XUpperLeftCorner;
            double y1 = YUpperLeftCorner;
            double x2 = XUpperLeftCorner + XRasterSize * XResolution;
            double y2 = YUpperLeftCorner - YRasterSize * YResolution;
            double[] p1 = new double[3] { x1, y1, 0 };
            double[] p2 = new double[3] { x2, y1, 0 };
            double[] p3 = new double[3] { x2, y2, 0 };
            double[] p4 = new double[3] { x1, y2, 0 };
            ct.TransformPoint(p1, x1, y1, 0);
            ct.TransformPoint(p2, x2, y1, 0);
            ct.TransformPoint(p3, x2, y2, 0);
            ct.TransformPoint(p4, x1, y2, 0);

            projectedBbox.Add(p1);
            projectedBbox.Add(p2);
            projectedBbox.Add(p3);
            projectedBbox.Add(p4);

            return projectedBbox;
        }

        [Obsolete]
        private List<int[]> bboxToPixelCoors(int imgWidth, int imgHeight, List<double[]> bbox)
        {
            // Rescales the projected corners into pixel positions relative to the box's minimum
            // corner.
            List<int[]> pxBbox = new List<int[]>();
            double xmin = bbox.Min(l => l[0]);
            double ymin = bbox.Min(l => l[1]);
            double xmax = bbox.Max(l => l[0]);
            double ymax = bbox.Max(l => l[1]);

            double xRes = imgWidth / (xmax - xmin);
            double yRes = imgHeight / (ymax - ymin);
            for (int i = 0; i < bbox.Count; i++)
            {
                int x = (int)((bbox[i][0] - xmin) / xRes);
                int y = (int)((bbox[i][1] - ymin) / yRes);

                pxBbox.Add(new int[2] { x, y });
            }

            return pxBbox;
        }

        /// <summary>
        /// Устаревший метод перепроецирования изображения
        /// </summary>
        /// <param name="srcImg"></param>
        /// <param name="ct"></param>
        /// <param name="projectedBbox"></param>
        /// <param name="projectedPxBbox"></param>
        /// <returns></returns>
        [Obsolete]
        private Bitmap reprojectBitmap(Bitmap srcImg, CoordinateTransformation ct, List<double[]> projectedBbox, List<int[]> projectedPxBbox)
        {
            // Walks every output pixel, maps its position back through ct to a source pixel, and
            // copies that colour. Positions that land at negative source pixels are painted red.
            double protXmin = projectedBbox.Min(l => l[0]);
            double protYmin = projectedBbox.Min(l => l[1]);
            double protXmax = projectedBbox.Max(l => l[0]);
            double protYmax = projectedBbox.Max(l => l[1]);

            int imgWidthMin = projectedPxBbox.Min(l => l[0]);
            int imgHeightMin = projectedPxBbox.Min(l => l[1]);
            int imgWidthMax = projectedPxBbox.Max(l => l[0]);
            int imgHeightMax = projectedPxBbox.Max(l => l[1]);

            int imgWidth = imgWidthMax - imgWidthMin;
            int imgHeight = imgHeightMax - imgHeightMin;
            Bitmap bitmap = new Bitmap(imgWidth, imgHeight, PixelFormat.Format32bppArgb);

            for (int w = 0; w < imgWidth; w++)
            {
                for (int h = 0; h < imgHeight; h++)
                {
                    double x = protXmin + w;
                    double y = protYmax - h;

                    double[] xy = new double[] { x, y };

                    ct.TransformPoint(xy, x, y, 0);

                    int px_x = (int)((xy[0] - XUpperLeftCorner) * XResolution);
                    int px_y = (int)((xy[1] - YUpperLeftCorner) * YResolution);
                    if (px_x < 0 || px_y < 0)
                    {
                        bitmap.SetPixel((int)w, (int)h, Color.Red);
                        continue;
                    }
                    bitmap.SetPixel((int)w, (int)h, srcImg.GetPixel(px_x, px_y));

                }
            }
            return bitmap;
        }

        /// <summary>
        /// Устаревший метод перепроецирования изображения
        /// </summary>
        /// <param name="img"></param>
        /// <returns></returns>
        [Obsolete]
        private static Bitmap changePixelFormat(Bitmap img)
        {
            // Converts any bitmap to 32bpp ARGB by drawing it onto a new bitmap of the same size;
            // the source is left unchanged.
            Bitmap newImg;
            System.Drawing.Size s = img.Size;
            newImg = new Bitmap(s.Width, img.Size.Height, PixelFormat.Format32bppArgb);
            System.Drawing.Graphics g = System.Drawing.Graphics.FromImage(newImg);
            g.DrawImage(img, new System.Drawing.Point(0, 0));
            g.Dispose();
            return newImg;
        }

        /// <summary>
        /// Устаревший метод перепроецирования 
        /// </summary>
        /// <param name="bmp"></param>
        /// <returns></returns>
        [Obsolete]
        private static Bitmap LockUnlockBits(Bitmap bmp)
        {
            // Edits the bitmap in place and returns it. For 32bpp ARGB, bytes are stored B,G,R,A,
            // so counter indexes alpha and the three bytes before it are the colour.
            Rectangle rect = new Rectangle(0, 0, bmp.Width, bmp.Height);

            // Lock the bitmap's bits.
            BitmapData bmpData = bmp.LockBits(rect, ImageLockMode.ReadWrite, bmp.PixelFormat);

            // Get the address of the first line.
            IntPtr ptr = bmpData.Scan0;

            // Declare an array to hold the bytes of the bitmap.
            int bytes = Math.Abs(bmpData.Stride) * (bmp.Height);
            byte[] rgbValues = new byte[bytes];

            // Copy the RGB values into the array.
            System.Runtime.InteropServices.Marshal.Copy(ptr, rgbValues, 0, bytes);
            if (bmp.PixelFormat == System.Drawing.Imaging.PixelFormat.Format32bppArgb)
            {
                for (int counter = 3; counter < rgbValues.Length; counter += 4)
                {
                    // A pixel whose blue, green and red bytes are all non-zero becomes fully
                    // opaque; a pixel with any zero colour byte keeps its alpha.
                    if (rgbValues[counter - 1] != 0 && rgbValues[counter - 2] != 0 && rgbValues[counter - 3] != 0)
                    {
                        rgbValues[counter] = 255;
                    }
                }
            }

            // Copy the RGB values back to the bitmap
            System.Runtime.InteropServices.Marshal.Copy(rgbValues, 0, ptr, bytes);

            // Unlock the bits.
            bmp.UnlockBits(bmpData);
            return bmp;
        }
    }
}
