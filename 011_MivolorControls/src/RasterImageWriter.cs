/*
 * Exports a georeferenced image to JPEG, PNG or TIFF with a matching world file and, on request, a
 * .prj file holding the target projection as WKT. It also reads GDAL datasets back into GDI+
 * bitmaps. When source and target projections match, the image is saved unchanged and the world
 * file comes straight from the bounds. Otherwise each output pixel is mapped back into the source
 * image through a projection converter and filled by bilinear interpolation of its four
 * neighbours. The two exportImage overloads both end in exportWorldFile and exportPrj, while
 * exportImageOld routes the pixels through a temporary GeoTIFF and lets GDAL warp and write them.
 * Progress leaves through the Writing event, raised by OnWriting during reprojection and once more
 * from a finally block when either exportImage overload ends.
 */
using System;
using System.Linq;
using System.IO;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Imaging;
using OSGeo.GDAL;
using OSGeo.OSR;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using Mivolor.Controls.Controls.Layers.Raster;
using Mivolor.Controls.Projections;
using Mivolor.Utils;

namespace Mivolor.Controls
{
    /// <summary>
    /// Instance state is only the Writing event and the temporary folder path, so one writer can
    /// serve several exports; the format, world-file, prj and interpolation helpers are static and
    /// need no instance.
    /// </summary>
    public class RasterImageWriter
    {
        #region RASTER_FORMAT enum

        /// <summary>
        /// JPEG and PNG map to their own encoders and world-file extensions. GTiff and NOTSUPPORTED
        /// both fall into the TIFF default of the two format helpers, while exportImageOld finds no
        /// driver for NOTSUPPORTED and throws.
        /// </summary>
        public enum RASTER_FORMAT
        {
            JPEG,
            GTiff,
            PNG,
            NOTSUPPORTED
        }

        #endregion
        
        #region Métodos

        /// <summary>
        /// Builds a three-band GeoTIFF in temp_folder from the bitmap, ties its corners to the
        /// bounds with four ground control points, then has GDAL copy it into file_name with the
        /// chosen driver, warped when the projections differ. Quality only affects JPEG and tfw
        /// only affects GTiff. Errors are logged and rethrown, and the temporary file is deleted on
        /// the success path and again in finally.
        /// </summary>
        public void exportImageOld(
            Bitmap img,
              string file_name,
              ProjectionOsr _srcProjection,
              ProjectionOsr _tgtProjection,
              RASTER_FORMAT raster_format,
              Bounds bounds,
              bool tfw,
              bool prj,
              int quality)
              
        {
            // Holding the instance lock serializes concurrent calls to this method on the same
            // writer, which all place their temporary files in the same temp_folder.
            lock (this)
            {
                // Declared before try so the finally block can reach the temporary file name.
                string tmp_nd_file = string.Empty;
                // GDAL Objects
                Dataset tmp_nd_src_ds = null;
                Dataset tmp_warped_ds = null;
                Dataset new_ds = null;
                Driver tmp_nd_drv = null;
                Driver format_drv = null;
                // Stays null for GTiff without tfw, so CreateCopy then receives no creation
                // options at all.
                string[] options = null;

                try
                {

                    // Register GDAL drivers
                    Gdal.AllRegister();

                    // Get Driver
                    tmp_nd_drv = Gdal.GetDriverByName("GTiff");

                    // Each supported format picks its driver and creation options; NOTSUPPORTED
                    // sets no driver, and the null check below turns that into an exception.
                    if (raster_format == RASTER_FORMAT.JPEG)
                    {
                        format_drv = OSGeo.GDAL.Gdal.GetDriverByName("JPEG");
                        // WORLDFILE=YES asks the driver for a world file beside the output. A
                        // quality of 0 is replaced by 100, so 0 gives the highest JPEG quality,
                        // while 75 is passed on as 75.
                        options = new string[]{"WORLDFILE=YES",
					    "QUALITY=" + (quality == 0 ? 100 : quality)};
                    }
                    else if (raster_format == RASTER_FORMAT.GTiff)
                    {
                        format_drv = OSGeo.GDAL.Gdal.GetDriverByName("GTiff");

                        if (tfw)
                        {
                            options = new string[] { "TFW=YES" };
                        }
                    }
                    else if (raster_format == RASTER_FORMAT.PNG)
                    {
                        format_drv = OSGeo.GDAL.Gdal.GetDriverByName("PNG");
                        options = new string[] { "WORLDFILE=YES" };
                    }

                    // A driver GDAL cannot supply, or the NOTSUPPORTED case, stops the export
                    // before any temporary or output file is created.
                    if (tmp_nd_drv == null ||
                        format_drv == null)
                    {
                        throw
                            new Exception("Raster Driver not initializated!!");
                    }

                    int width = img.Width;
                    int height = img.Height;
                         
                    string tmp_string = string.Empty;
        
                    Random tmp_rnd = new Random();
                    // Eight random lowercase letters make the temporary file name unique.
                    // Next excludes the z code, so the range is a to y.
                    for(int i = 0; i < 8; i++)
                    {
                        tmp_string +=
                            Convert.ToChar(
                                tmp_rnd.Next(ConstantsAscii.ASCII_LOWERCASE_A, ConstantsAscii.ASCII_LOWERCASE_Z));
                    }

                    string file_extension = 
                        Path.GetExtension(file_name);
                    
                    string file_name_without_extension =  Path.GetFileNameWithoutExtension(file_name);

                    
                    // The temporary name keeps the output's base name and extension: output
                    // C:\out\map.tif with suffix abcdefgh becomes temp_folder\map_abcdefgh.tif.
                    // The extension is kept even though the GTiff driver writes this file.
                    tmp_nd_file =
                        temp_folder + @"\" +
                        file_name_without_extension + "_" +
                        tmp_string +
                        file_extension;
	
                    // Block sizes equal to the image make each band a single block; TFW=YES also
                    // asks for a world file beside the temporary file.
                    string[] tmp_nd_options = new string[] { "TFW=YES",
				    "BLOCKXSIZE=" + img.Width, "BLOCKYSIZE=" + img.Height};

                    // Three byte bands, one per colour channel, sized exactly like the bitmap.
                    tmp_nd_src_ds =
                        tmp_nd_drv.Create(
                            tmp_nd_file,
                            img.Width,
                            img.Height, 3, DataType.GDT_Byte, tmp_nd_options);

                    
                    // The corners tie pixel/line positions to map coordinates: pixel (0,0) is
                    // (Left, Bottom) and (Width, Height) is (Right, Top), so line numbers grow
                    // northwards, which is why the pixel copy below flips the rows.
                    OSGeo.GDAL.GCP[] GCPList = new OSGeo.GDAL.GCP[4];

                    GCPList[0] = new OSGeo.GDAL.GCP(
                        bounds.Left, bounds.Bottom, 0.0, 0, 0, "info0", "id0");
                    GCPList[1] = new OSGeo.GDAL.GCP(
                        bounds.Right, bounds.Bottom, 0.0, img.Width, 0, "info1", "id1");
                    GCPList[2] = new OSGeo.GDAL.GCP(
                        bounds.Left, bounds.Top, 0.0, 0, img.Height, "info2", "id2");
                    GCPList[3] = new OSGeo.GDAL.GCP(
                        bounds.Right, bounds.Top, 0.0, img.Width, img.Height, "info3", "id3");


                    tmp_nd_src_ds.SetGCPs(GCPList, "");

                    // One byte per pixel per channel, stored line after line, so pixel (j, i) of
                    // the dataset sits at index i*width + j.
                    byte[] red_values = new byte[width*height];
                    byte[] green_values = new byte[width*height];
                    byte[] blue_values = new byte[width*height];

                    int k = 0;
                    for (int i = 0; i < height; i++)
                    {
                        for (int j = 0; j < width; j++)
                        {
                            red_values[k] = img.GetPixel(j, height-1-i).R;
                            green_values[k] = img.GetPixel(j, height-1-i).G;
                            blue_values[k] = img.GetPixel(j, height-1-i).B;

                            k++;
                        }
                    }

                    // GDAL numbers bands from 1; bands 1, 2 and 3 receive red, green and blue.
                    Band red_band = tmp_nd_src_ds.GetRasterBand(1);
                    Band green_band = tmp_nd_src_ds.GetRasterBand(2);
                    Band blue_band = tmp_nd_src_ds.GetRasterBand(3);

                    // Each write covers the full raster at full size, so every buffer must hold
                    // exactly width*height bytes in line order; the trailing zeros select the
                    // default pixel and line spacing.
                    red_band.WriteRaster(0, 0, width, height, red_values, width, height, 0, 0);
                    red_band.FlushCache();
                    green_band.WriteRaster(0, 0, width, height, green_values, width, height, 0, 0);
                    red_band.FlushCache();
                    blue_band.WriteRaster(0, 0, width, height, blue_values, width, height, 0, 0);
                    red_band.FlushCache();

                    #region Exportar imagen

                    if (tmp_nd_src_ds == null)
                    {
                        throw
                            new Exception("Dataset not initializated!!");
                    }

                    // The source system comes from its Proj4 text and is exported as WKT for the
                    // warp. dst_wkt is built from the EPSG code when one is set and from Proj4
                    // otherwise, the same rule exportPrj follows.
                    OSGeo.OSR.SpatialReference src_srs = new OSGeo.OSR.SpatialReference("");
                    src_srs.ImportFromProj4(_srcProjection.Proj4);
                    string src_wkt;
                    src_srs.ExportToWkt(out src_wkt);

                    string dst_wkt;

                    OSGeo.OSR.SpatialReference dst_srs = new OSGeo.OSR.SpatialReference("");
                    if (_tgtProjection.EPSG != 0)
                    {
                        dst_srs.ImportFromEPSG(_tgtProjection.EPSG);
                        dst_srs.ExportToWkt(out dst_wkt);
                    }
                    else
                    {
                        dst_srs.ImportFromProj4(_tgtProjection.Proj4);
                        dst_srs.ExportToWkt(out dst_wkt);
                    }

                    Gdal.GetConfigOption(
                        "SKIP_NOSOURCE",
                        null);

                    // Equal projections copy the temporary dataset as it is. Otherwise a warped
                    // virtual dataset reprojects it from src_wkt to dst_wkt with bilinear
                    // resampling and a maximum error of 1.0 pixel, and CreateCopy reads through it
                    // to write the file.
                    if (_srcProjection.Equals(_tgtProjection))
                    {
                        // A strict flag of 0 lets the driver adapt data it cannot copy exactly;
                        // SampleDelegateMethod prints progress and gets the trailing text as its
                        // Data pointer.
                        new_ds = format_drv.CreateCopy(
                            file_name, tmp_nd_src_ds,
                            0, options,
                            new OSGeo.GDAL.Gdal.GDALProgressFuncDelegate(SampleDelegateMethod), "exporting raster data");

                    }
                    else
                    {
                        tmp_warped_ds = Gdal.AutoCreateWarpedVRT(
                            tmp_nd_src_ds, src_wkt, dst_wkt,
                            ResampleAlg.GRA_Bilinear,
                            1.0);

                        new_ds = format_drv.CreateCopy(
                            file_name, tmp_warped_ds,
                            0, options,
                            new OSGeo.GDAL.Gdal.GDALProgressFuncDelegate(SampleDelegateMethod), "exporting raster data");

                    }


                    // The .prj name replaces the output extension, so map.jpg is paired with
                    // map.prj.
                    if (prj == true)
                    {
                        StreamWriter prjFile = new StreamWriter(file_name.Replace(file_extension, ".prj"));
                        prjFile.WriteLine(dst_wkt);
                        prjFile.Close();
                    }



                    #endregion

                    tmp_nd_src_ds.Dispose();
                    if (tmp_warped_ds != null)
                    {
                        tmp_warped_ds.Dispose();
                    }
                    // FlushCache before Dispose makes the driver finish writing the output file.
                    new_ds.FlushCache();
                    new_ds.Dispose();

                    tmp_nd_drv.Dispose();
                    format_drv.Dispose();




                    // The temporary GeoTIFF is removed once the output exists; finally repeats
                    // this so the file also goes when an exception occurs.
                    System.IO.FileInfo tmp_nd_fi = new FileInfo(tmp_nd_file);
                    if (tmp_nd_fi.Exists)
                    {
                        tmp_nd_fi.Delete();
                    }

                }
                catch (Exception e)
                {
                    // The message is logged and the exception rethrown unchanged, so callers still
                    // see the original error.
                    ControlLogger.Notify(
        EventType.EVENT_TYPE_TRACE_ERROR,
        "Error exporting raster file : " + e.Message);
                    throw;
                }
                finally
                {
                    if (tmp_nd_src_ds != null)
                    {
                        tmp_nd_src_ds.Dispose();
                    }
                    if (tmp_warped_ds != null)
                    {
                        tmp_warped_ds.Dispose();
                    }
                    if (new_ds != null)
                    {
                        new_ds.Dispose();
                    }
                    if (tmp_nd_drv != null)
                    {
                        tmp_nd_drv.Dispose();
                    }


                    System.IO.FileInfo tmp_nd_fi = new FileInfo(tmp_nd_file);
                    if (tmp_nd_fi.Exists)
                    {
                        tmp_nd_fi.Delete();
                    }
                }
            }
            
        }

        /// <summary>
        /// Converts a dataset into a bitmap.
        /// </summary>
        /// <param name="ds">Source datasource.</param>
        /// <returns>The bitmap, or null on error.</returns>
        public static Bitmap saveDatasetToBitmap(Dataset ds)
        {
            // The bitmap takes the dataset's full raster size in 24-bit RGB, and LockBits exposes
            // its pixel memory so GDAL can read straight into it instead of setting pixels one by
            // one.
            Bitmap bitmap = new System.Drawing.Bitmap(
                ds.RasterXSize,
                ds.RasterYSize,
                System.Drawing.Imaging.PixelFormat.Format24bppRgb);

            System.Drawing.Imaging.BitmapData bitmapData = bitmap.LockBits(
                new System.Drawing.Rectangle(0, 0,
                    ds.RasterXSize,
                    ds.RasterYSize),
                System.Drawing.Imaging.ImageLockMode.ReadWrite,
                System.Drawing.Imaging.PixelFormat.Format24bppRgb);

            try
            {
                // GDI+ pads each row to a multiple of four bytes, so Stride can exceed 3*width;
                // using it as the line spacing starts every row at its padded offset. For width 5,
                // rows start 16 bytes apart, not 15.
                int stride = bitmapData.Stride;
                IntPtr buf = bitmapData.Scan0;

                // Band order 3,2,1 is written at offsets 0,1,2, because GDI+ stores 24bpp as B,G,R.
                ds.ReadRaster(0, 0, ds.RasterXSize, ds.RasterYSize,
                    buf, ds.RasterXSize, ds.RasterYSize,
                    DataType.GDT_Byte, // new bands data type
                    3, // number of bands
                    new int[3] { 3, 2, 1 }, //bandlist
                    3, //nPixelSpace
                    stride, //nLineSpace
                    1); //nBandSpace

            }
            catch (Exception e)
            {
                // On failure the error is logged and null returned; the finally block still
                // unlocks the bitmap before the method exits.
                ControlLogger.Notify(
    EventType.EVENT_TYPE_TRACE_ERROR,
    "Error exporting raster file : " + e.Message);
                return null;
            }
            finally
            {
                bitmap.UnlockBits(bitmapData);
            }

            return bitmap;
        }

        /// <summary>
        /// Saves a dataset in a bitmap file.
        /// </summary>
        /// <param name="ds">Source datasource.</param>
        /// <param name="filename">Filename to save</param>
        /// <param name="iOverview">Which overview to use</param>
        private static void SaveBitmapBuffered(
            Dataset ds, string filename, int iOverview)
        {
            // Bands 1, 2 and 3 must report red, green and blue colour interpretation in that
            // order, otherwise a message is printed and nothing is written.
            Band redBand = ds.GetRasterBand(1);

            if (redBand.GetRasterColorInterpretation() !=
                ColorInterp.GCI_RedBand)
            {
                Console.WriteLine("Non RGB images are not supported by this sample! ColorInterp = " + redBand.GetRasterColorInterpretation().ToString());
                return;
            }

            if (ds.RasterCount < 3)
            {
                Console.WriteLine(
                    "The number of the raster bands is not enough to run this sample");
                System.Environment.Exit(-1);
            }

            // A non-negative iOverview replaces the band with that overview when it exists. With
            // -1 the full band stays; with 2 on a band that has only overviews 0 and 1, the full
            // band also stays.
            if (iOverview >= 0 && redBand.GetOverviewCount() > iOverview)
            {
                redBand = redBand.GetOverview(iOverview);
            }

            Band greenBand = ds.GetRasterBand(2);

            if (greenBand.GetRasterColorInterpretation() !=
                ColorInterp.GCI_GreenBand)
            {
                Console.WriteLine("Non RGB images are not supported by this sample! ColorInterp = " + greenBand.GetRasterColorInterpretation().ToString());
                return;
            }

            if (iOverview >= 0 && greenBand.GetOverviewCount() > iOverview)
            {
                greenBand = greenBand.GetOverview(iOverview);
            }


            Band blueBand = ds.GetRasterBand(3);

            if (blueBand.GetRasterColorInterpretation() !=
                ColorInterp.GCI_BlueBand)
            {
                Console.WriteLine("Non RGB images are not supported by this sample! ColorInterp = " + blueBand.GetRasterColorInterpretation().ToString());
                return;
            }

            if (iOverview >= 0 && blueBand.GetOverviewCount() > iOverview)
            {
                blueBand = blueBand.GetOverview(iOverview);
            }
            // Output size follows the red band after the overview choice, so the three bands must
            // end up the same size for the reads below to fill their arrays.
            int rasterXSize = redBand.XSize;
            int rasterYSize = redBand.YSize;
            Bitmap bitmap = new System.Drawing.Bitmap
                                (rasterXSize, rasterYSize,
                                System.Drawing.Imaging.PixelFormat.Format32bppRgb);

            // Only the three band reads are timed, and the result is printed to the console in
            // milliseconds.
            DateTime dt1 = DateTime.Now;

            byte[] redPixels = new byte[rasterXSize * rasterYSize];
            byte[] greenPixels = new byte[rasterXSize * rasterYSize];
            byte[] bluePixels = new byte[rasterXSize * rasterYSize];

            redBand.ReadRaster(
                0, 0, rasterXSize, rasterYSize,
                redPixels,
                rasterXSize, rasterYSize,
                0, 0);
            greenBand.ReadRaster(
                0, 0, rasterXSize, rasterYSize,
                greenPixels,
                rasterXSize, rasterYSize,
                0, 0);
            blueBand.ReadRaster(
                0, 0, rasterXSize, rasterYSize,
                bluePixels,
                rasterXSize, rasterYSize,
                0, 0);
            TimeSpan ts = DateTime.Now - dt1;
            System.Console.WriteLine("SaveBitmapBuffered fetch time: "
                + ts.TotalMilliseconds + " ms");

            // Pixel (col, row) sits at index col + row*rasterXSize in each array and is copied
            // into the 32-bit bitmap one pixel at a time.
            for (int col = 0; col < rasterXSize; col++)
            {
                for (int row = 0; row < rasterYSize; row++)
                {
                    System.Drawing.Color c =
                        System.Drawing.Color.FromArgb(
                        Convert.ToInt32(redPixels[col + row * rasterXSize]),
                        Convert.ToInt32(greenPixels[col + row * rasterXSize]),
                        Convert.ToInt32(bluePixels[col + row * rasterXSize]));

                    bitmap.SetPixel(col, row, c);
                }
            }


            // Save without an ImageFormat does not follow the file name's extension; an in-memory
            // bitmap like this one is written as PNG.
            bitmap.Save(filename);
        }

        /// <summary>
        /// Matches GDAL's progress callback: Complete runs from 0 to 1 and is printed as a
        /// percentage, so 0.25 prints 25% Completed. Non-null Message and Data pointers are read as
        /// ANSI strings. Returning 1 tells GDAL to go on, since 0 would cancel the operation.
        /// </summary>
        public static int SampleDelegateMethod(double Complete, IntPtr Message, IntPtr Data)
        {
            Console.Write("Exporting ... " + Complete * 100 + "% Completed.");
            if (Message != IntPtr.Zero)
                Console.Write(" Message:" + System.Runtime.InteropServices.Marshal.PtrToStringAnsi (Message));

            if (Data != IntPtr.Zero)
                Console.Write(" Data:" + System.Runtime.InteropServices.Marshal.PtrToStringAnsi(Data));

            Console.WriteLine("");
             return 1;   
        }

        /// <summary>
        /// Exports the raster to the given file.
        /// </summary>
        /// <param name="img">Image to export.</param>
        /// <param name="file_name">Output file name.</param>
        /// <param name="_srcProjection">Source projection.</param>
        /// <param name="_tgtProjection">Target projection.</param>
        public void exportImage(
              System.Windows.Media.Imaging.BitmapSource img,
              string file_name,
              ProjectionOsr _srcProjection,
              ProjectionOsr _tgtProjection,
              RASTER_FORMAT raster_format,
              Bounds bounds,
              bool tfw,
              bool prj,
              int quality)
        {
            // total stays 100 when no reprojection runs, so the closing event then reports 100 of
            // 100.
            int total = 100;

            int width = img.PixelWidth;
            int height = img.PixelHeight;
            // The byte count assumes 4 bytes per pixel. Pixel sizes are used so the buffer matches
            // the image at any DPI.
            byte[] pixels = new byte[width * height * 4];

            // Rows are copied tightly packed at width*4 bytes. The reprojection loop reads offset
            // +2 as red, +1 as green and +0 as blue, so the source is expected in a blue-first
            // 32-bit layout.
            img.CopyPixels(pixels, width * 4, 0);
            try
            {
                // Both values come from rasterFormatToEncoder; GTiff and NOTSUPPORTED give the
                // TIFF encoder and a .tfw extension.
                string woldfile_extension;
                BitmapEncoder encoder = null;
                //Define el formato de salida
                rasterFormatToEncoder(raster_format, out woldfile_extension,
                    out encoder);

                // These four values feed exportWorldFile after either branch, so each branch must
                // assign all of them.
                double x_res_origen;
                double y_res_origen;
                double min_x_origen;
                double max_y_origen;

                # region reproyección
                if (_srcProjection.Equals(_tgtProjection))
                {
                    //Exporta raster con su wld original
                    x_res_origen = (bounds.Right - bounds.Left) / width;
                    // Pixel size is the bounds span divided by the pixel count: Left 1000, Right
                    // 2000 and width 500 give 2 units per pixel. The world file then starts at
                    // (Left, Top).
                    y_res_origen = (bounds.Top - bounds.Bottom) / height;
                    min_x_origen = bounds.Left;
                    max_y_origen = bounds.Top;

                    // FileMode.Create truncates an existing file, and the unchanged image is
                    // encoded as the encoder's only frame.
                    FileStream fileStream = new FileStream(file_name, FileMode.Create);
                    encoder.Frames.Add(BitmapFrame.Create(img));
                    encoder.Save(fileStream);
                    fileStream.Close();
                }
                else
                {
                    //Nuevo raster reproyectado

                    //Transformador de tgt a origen
                    ProjectionConverter _reverseTransformer = new ProjectionConverter(_tgtProjection, _srcProjection);
                    //Transformador de origen a tgt
                    ProjectionConverter _normalTransformer = new ProjectionConverter(_srcProjection, _tgtProjection);

                    //Obtiene las coordenadas del raster en origen transformando los limites de los valores en metros de BOUNDS en _tgtProjection
                    double[] tmp_lt_src = _normalTransformer.convert(new double[] { bounds.Left, bounds.Bottom });
                    // The lower-left and upper-right bound corners pass through the converter
                    // built from (_srcProjection, _tgtProjection). The results frame the output
                    // raster, with tmp_lt_src as its lower-left and tmp_rb_src as its upper-right
                    // corner.
                    double[] tmp_rb_src = _normalTransformer.convert(new double[] { bounds.Right, bounds.Top });
                    min_x_origen = tmp_lt_src[0];
                    max_y_origen = tmp_rb_src[1];

                    //Calcula la resolución del raster reproyectado
                    x_res_origen = (tmp_rb_src[0] - tmp_lt_src[0]) / width;
                    y_res_origen = (tmp_rb_src[1] - tmp_lt_src[1]) / height;

                    //Coge el mínimo
                    double tmp_res = Math.Min(x_res_origen, y_res_origen);
                    // The smaller pixel size is used on both axes, giving square output pixels
                    // that lose no detail on either axis. With converted corners (0,0) and
                    // (1000,500) and a 200x200 image, x gives 5 and y gives 2.5, so 2.5 is kept
                    // and the output becomes 400 by 200.
                    x_res_origen = tmp_res;
                    y_res_origen = tmp_res;


                    //Resolución de correción transformando BOUNDS en límites metericos en _tgtProjections a los límites
                    //en metros de _srcProjection
                    double x_res_transformada = (bounds.Right - bounds.Left) / (width);
                    // These sizes map the original bounds onto source pixels and turn each point
                    // brought back to the source projection into a fractional pixel position.
                    double y_res_transformada = (bounds.Top - bounds.Bottom) / (height);

                    // The cast truncates, so a span of 999.9 at 2.5 units per pixel gives 399
                    // columns, not 400.
                    int width_transformada = (int)((tmp_rb_src[0] - tmp_lt_src[0]) / tmp_res);
                    int height_transformada = (int)((tmp_rb_src[1] - tmp_lt_src[1]) / tmp_res);
                    // Starts all zero, so output pixels that fall outside the source stay fully
                    // transparent once read as Pbgra32.
                    byte[] final_pixels = new byte[height_transformada * width_transformada * 4];

                    // Progress counts columns. Step is a twentieth of the width and at least 1, so
                    // a 400-column output reports at i = 0, 20, ..., 380 and a 10-column output
                    // reports at every column.
                    total = width_transformada;
                    int step = Math.Max(1, total / 20);

                    OnWriting(new Mivolor.Controls.WriteEventArgs(0, total, "ExportRaster_Title"));

                    for (int i = 0; i < width_transformada; i++)
                    {
                        // Column i lies i output pixels east of the lower-left corner; in the
                        // inner loop, row j lies j pixels north of it.
                        double tmp_increase_x = tmp_res * i;
                        double x_dest = tmp_lt_src[0] + tmp_increase_x;
                        if (i % step == 0)
                        {
                            OnWriting(new Mivolor.Controls.WriteEventArgs(i, total, null));
                        }

                        for (int j = 0; j < height_transformada; j++)
                        {
                            double tmp_increase_y = tmp_res * j;
                            double y_dest = tmp_lt_src[1] + tmp_increase_y;

                            //transforma el punto de tgt en coordenadas en origen
                            double[] point_orig_coordinates = _reverseTransformer.convert(new double[] { x_dest, y_dest });
                            // The point is converted back and turned into a fractional pixel
                            // position. The y value is flipped because bitmap rows grow downwards
                            // while map y grows north: with Bottom 0, a y size of 2 and height
                            // 100, a y of 50 gives row 100 - 25 = 75.
                            double screen_point_x = (point_orig_coordinates[0] - bounds.Left) / x_res_transformada;
                            double screen_point_y = height - ((point_orig_coordinates[1] - bounds.Bottom) / y_res_transformada);


                            double[] point = new double[] { screen_point_x, screen_point_y };
                            // The fractional parts become the interpolation weights, and the
                            // integer parts select the upper-left neighbour.
                            double point_dec_x = point[0] - (int)point[0];
                            double point_dec_y = point[1] - (int)point[1];
                            int[] lt_band = new int[3];
                            int[] rt_band = new int[3];
                            int[] rb_band = new int[3];
                            int[] lb_band = new int[3];
                            bool is_in = false;

                            // The strict limits keep the +1 neighbours inside the image. A
                            // position of exactly 0, or of width-1 and beyond, counts as outside,
                            // so such output pixels are never sampled.
                            if (point[0] > 0 && point[0] < width - 1 &&
                                point[1] > 0 && point[1] < height - 1)
                            {
                                is_in = true;
                                int x_ind = (int)point[0];
                                int y_ind = (int)point[1];
                                // Each pixel starts at (row*width + column)*4. Bytes +2, +1 and +0
                                // are stored as red, green and blue in slots 0, 1 and 2.
                                lt_band[0] = Convert.ToInt32(pixels[(y_ind * width + x_ind) * 4 + 2]);
                                lt_band[1] = Convert.ToInt32(pixels[(y_ind * width + x_ind) * 4 + 1]);
                                lt_band[2] = Convert.ToInt32(pixels[(y_ind * width + x_ind) * 4]);
                                x_ind = (int)point[0] + 1; y_ind = (int)point[1];
                                rt_band[0] = Convert.ToInt32(pixels[(y_ind * width + x_ind) * 4 + 2]);
                                rt_band[1] = Convert.ToInt32(pixels[(y_ind * width + x_ind) * 4 + 1]);
                                rt_band[2] = Convert.ToInt32(pixels[(y_ind * width + x_ind) * 4]);
                                x_ind = (int)point[0] + 1; y_ind = (int)point[1] + 1;
                                rb_band[0] = Convert.ToInt32(pixels[(y_ind * width + x_ind) * 4 + 2]);
                                rb_band[1] = Convert.ToInt32(pixels[(y_ind * width + x_ind) * 4 + 1]);
                                rb_band[2] = Convert.ToInt32(pixels[(y_ind * width + x_ind) * 4]);
                                x_ind = (int)point[0]; y_ind = (int)point[1] + 1;
                                lb_band[0] = Convert.ToInt32(pixels[(y_ind * width + x_ind) * 4 + 2]);
                                lb_band[1] = Convert.ToInt32(pixels[(y_ind * width + x_ind) * 4 + 1]);
                                lb_band[2] = Convert.ToInt32(pixels[(y_ind * width + x_ind) * 4]);
                            }

                            // rgb shares lt_band's array, so the writes below overwrite the
                            // upper-left samples after they have already been copied into band1 to
                            // band3.
                            int[] rgb = lt_band;
                            if (is_in)
                            {
                                // The arrays are ordered lt, rt, lb, rb. colorBilineal weights
                                // index 2 as (1-x)*y and index 3 as x*y, so lb receives the
                                // lower-left weight and rb the lower-right weight.
                                int[] band1 = new int[4] {lt_band[0], rt_band[0], 
                                            lb_band[0], rb_band[0]};
                                int[] band2 = new int[4] {lt_band[1], rt_band[1], 
                                            lb_band[1], rb_band[1]};
                                int[] band3 = new int[4] {lt_band[2], rt_band[2], 
                                            lb_band[2], rb_band[2]};

                                // The weights are non-negative and add up to 1, so the results
                                // stay within 0 to 255, and the int cast truncates, so 127.9
                                // becomes 127.
                                int b1 = (int)colorBilineal(band1, point_dec_x, point_dec_y);
                                int b2 = (int)colorBilineal(band2, point_dec_x, point_dec_y);
                                int b3 = (int)colorBilineal(band3, point_dec_x, point_dec_y);

                                rgb[0] = b1;
                                rgb[1] = b2;
                                rgb[2] = b3;



                                // Output row height_transformada-j-1 flips j back so that j = 0,
                                // the southernmost row, lands at the bottom of the image. Bytes
                                // are written blue, green, red, then alpha 255 for an opaque
                                // pixel.
                                final_pixels[((height_transformada - j - 1) * width_transformada + i) * 4] = Convert.ToByte(rgb[2]);
                                final_pixels[((height_transformada - j - 1) * width_transformada + i) * 4 + 1] = Convert.ToByte(rgb[1]);
                                final_pixels[((height_transformada - j - 1) * width_transformada + i) * 4 + 2] = Convert.ToByte(rgb[0]);
                                final_pixels[((height_transformada - j - 1) * width_transformada + i) * 4 + 3] = Convert.ToByte(255);
                            }

                        }
                    }

                    // 96 DPI and Pbgra32 match the 4-byte, blue-first layout filled above; with
                    // alpha at 255, premultiplying changes no colour value.
                    BitmapSource image_transformada =
                        BitmapSource.Create(
                        width_transformada,
                        height_transformada,
                        96, 96, System.Windows.Media.PixelFormats.Pbgra32, null, final_pixels,
                        width_transformada * 4);

                    //Exporta a archivo
                    FileStream fileStream = new FileStream(file_name, FileMode.Create);
                    // The encoder was created fresh by rasterFormatToEncoder, so the reprojected
                    // image is its only frame.
                    encoder.Frames.Add(BitmapFrame.Create(image_transformada));
                    encoder.Save(fileStream);
                    fileStream.Close();
                }
                #endregion

                //Exporta fichero mundo
                exportWorldFile(file_name, woldfile_extension, x_res_origen, y_res_origen, min_x_origen, max_y_origen);


                //Exporta prj
                if (prj == true)
                {
                    // The .prj describes the target projection, which matches the world file
                    // written just before it in both branches.
                    exportPrj(file_name, _tgtProjection);
                }

            }
            catch (System.Exception e)
            {
                ControlLogger.Notify(
    EventType.EVENT_TYPE_TRACE_ERROR,
    "Error reprojecting raster : " + e.Message);
                throw;
            }
            finally
            {
                // Raised from finally, so listeners get a closing event even after an error. total
                // is the column count once reprojection has started, and 100 otherwise.
                OnWriting(new Mivolor.Controls.WriteEventArgs(total, total, "TaskCompleted"));
            }
        }

        /// <summary>
        /// Same result as the BitmapSource overload but built on GDI+ types. The unchanged case
        /// saves the bitmap directly, and reprojection reads and writes raw pixel bytes through
        /// Bitmap24 wrappers. Output pixels that fall outside the source are written black rather
        /// than left transparent.
        /// </summary>
        public void exportImage(
              Bitmap img,
              string file_name,
              ProjectionOsr _srcProjection,
              ProjectionOsr _tgtProjection,
              RASTER_FORMAT raster_format,
              Bounds bounds,
              bool tfw,
              bool prj,
              int quality)
        {

            int total = 100;

            try
            {
                #region Reproyección

                if (_srcProjection.Equals(_tgtProjection))
                {
                    //Exporta raster con su wld original
                    double x_res_origen = (bounds.Right - bounds.Left) / img.Width;
                    double y_res_origen = (bounds.Top - bounds.Bottom) / img.Height;
                    double min_x_origen = bounds.Left;
                    double max_y_origen = bounds.Top;

                    //Define el formato de salida
                    string woldfile_extension = string.Empty;
                    // Jpeg is only an initial value; rasterFormatToImageFormat assigns the out
                    // parameter in every branch of its switch.
                    ImageFormat imageFormat = ImageFormat.Jpeg;

                    rasterFormatToImageFormat(raster_format, out woldfile_extension,
                        out imageFormat);

                    //Exporta a archivo
                    img.Save(file_name, imageFormat);

                    //Exporta fichero mundo
                    exportWorldFile(file_name, woldfile_extension, x_res_origen, y_res_origen, min_x_origen, max_y_origen);

                }
                else
                {
                    //Nuevo raster reproyectado

                    //Transformador de tgt a origen
                    ProjectionConverter _reverseTransformer = new ProjectionConverter(_tgtProjection, _srcProjection);
                    //Transformador de origen a tgt
                    ProjectionConverter _normalTransformer = new ProjectionConverter(_srcProjection, _tgtProjection);

                    //Obtiene las coordenadas del raster en origen transformando los limites de los valores en metros de BOUNDS en _tgtProjection
                    double[] tmp_lt_src = _normalTransformer.convert(new double[] { bounds.Left, bounds.Bottom });
                    double[] tmp_rb_src = _normalTransformer.convert(new double[] { bounds.Right, bounds.Top });

                    //Calcula la resolución del raster reproyectado
                    double x_res_origen = (tmp_rb_src[0] - tmp_lt_src[0]) / img.Width;
                    double y_res_origen = (tmp_rb_src[1] - tmp_lt_src[1]) / img.Height;

                    //Coge el mínimo
                    double tmp_res = Math.Min(x_res_origen, y_res_origen);

                    //Resolución de correción transformando BOUNDS en límites metericos en _tgtProjections a los límites
                    //en metros de _srcProjection
                    double x_res_transformada = (bounds.Right - bounds.Left) / (img.Width);
                    double y_res_transformada = (bounds.Top - bounds.Bottom) / (img.Height);

                    // Output size follows the same rule as the other overload: the converted span
                    // divided by the smaller pixel size, then truncated.
                    int width_transformada = (int)((tmp_rb_src[0] - tmp_lt_src[0]) / tmp_res);
                    int height_transformada = (int)((tmp_rb_src[1] - tmp_lt_src[1]) / tmp_res);

                    // A 24-bit target with three bytes per pixel matches the index arithmetic used
                    // for posD below.
                    Bitmap bmp_2 = new Bitmap(
                        width_transformada,
                        height_transformada,
                        System.Drawing.Imaging.PixelFormat.Format24bppRgb);

                    // LockBitmap is called on both wrappers before the loop indexes ImageBytes,
                    // and UnlockBitmap on both before the output is saved.
                    Bitmap24 image_2 = new Bitmap24(bmp_2);
                    image_2.LockBitmap();

                    Bitmap24 image = new Bitmap24(img);
                    image.LockBitmap();

                    total = width_transformada;
                    // Progress is reported every twentieth of the columns, at least every column,
                    // as in the other overload.
                    int step = Math.Max(1, total / 20);

                    OnWriting(new Mivolor.Controls.WriteEventArgs(0, total, "ExportRaster_Title"));

                    for (int i = 0; i < width_transformada; i++)
                    {
                        double tmp_increase_x = tmp_res * i;
                        double x_dest = tmp_lt_src[0] + tmp_increase_x;
                        if (i % step == 0)
                        {
                            OnWriting(new Mivolor.Controls.WriteEventArgs(i, total, null));
                        }

                        for (int j = 0; j < height_transformada; j++)
                        {
                            double tmp_increase_y = tmp_res * j;
                            double y_dest = tmp_lt_src[1] + tmp_increase_y;

                            //transforma el punto de tgt en coordenadas en origen
                            double[] point_orig_coordinates = _reverseTransformer.convert(new double[] { x_dest, y_dest });
                            double x_orig = (point_orig_coordinates[0] - bounds.Left) / x_res_transformada;
                            // y is flipped against img.Height because bitmap rows grow downwards
                            // while map y grows north.
                            double y_orig = img.Height - ((point_orig_coordinates[1] - bounds.Bottom) / y_res_transformada);

                            #region bilinear interpolation

                            double[] point = new double[] { x_orig, y_orig };
                            double point_dec_x = point[0] - (int)point[0];
                            double point_dec_y = point[1] - (int)point[1];

                            int[] lt_band = new int[3];
                            int[] rt_band = new int[3];
                            int[] rb_band = new int[3];
                            int[] lb_band = new int[3];

                            bool is_in = false;

                            if (point[0] > 0 && point[0] < img.Width - 1 &&
                                point[1] > 0 && point[1] < img.Height - 1)
                            {
                                is_in = true;

                                int x_ind = (int)point[0];
                                int y_ind = (int)point[1];

                                int posB;

                                // Offsets advance RowSizeBytes per row and 3 bytes per pixel,
                                // which keeps any row padding out of the arithmetic. Bytes +2, +1
                                // and +0 are read as red, green and blue.
                                posB = (y_ind * image.RowSizeBytes) + (x_ind * 3);
                                //GetPixel(x_ind, y_ind)
                                lt_band[0] = Convert.ToInt32(image.ImageBytes[posB + 2]);
                                lt_band[1] = Convert.ToInt32(image.ImageBytes[posB + 1]);
                                lt_band[2] = Convert.ToInt32(image.ImageBytes[posB]);
                                
                                posB = (y_ind * image.RowSizeBytes) + ((x_ind + 1) * 3);
                                //GetPixel(x_ind + 1, y_ind)
                                rt_band[0] = Convert.ToInt32(image.ImageBytes[posB + 2]);
                                rt_band[1] = Convert.ToInt32(image.ImageBytes[posB + 1]);
                                rt_band[2] = Convert.ToInt32(image.ImageBytes[posB]);
                                
                                posB = ((y_ind + 1) * image.RowSizeBytes) + ((x_ind + 1) * 3);
                                //GetPixel(x_ind + 1, y_ind + 1)
                                rb_band[0] = Convert.ToInt32(image.ImageBytes[posB + 2]);
                                rb_band[1] = Convert.ToInt32(image.ImageBytes[posB + 1]);
                                rb_band[2] = Convert.ToInt32(image.ImageBytes[posB]);
                                
                                posB = ((y_ind +1) * image.RowSizeBytes) + ((x_ind) * 3);
                                //GetPixel(x_ind, y_ind + 1)
                                lb_band[0] = Convert.ToInt32(image.ImageBytes[posB + 2]);
                                lb_band[1] = Convert.ToInt32(image.ImageBytes[posB + 1]);
                                lb_band[2] = Convert.ToInt32(image.ImageBytes[posB]);
                            }

                            // Outside the source, rgb stays the zero-filled lt_band, so the pixel
                            // is written as black.
                            int[] rgb = lt_band;
                            if (is_in)
                            {
                                int[] band1 = new int[4] {lt_band[0], rt_band[0], 
                                lb_band[0], rb_band[0]};
                                int[] band2 = new int[4] {lt_band[1], rt_band[1], 
                                lb_band[1], rb_band[1]};
                                int[] band3 = new int[4] {lt_band[2], rt_band[2], 
                                lb_band[2], rb_band[2]};

                                double b1 = colorBilineal(band1, point_dec_x, point_dec_y);
                                double b2 = colorBilineal(band2, point_dec_x, point_dec_y);
                                double b3 = colorBilineal(band3, point_dec_x, point_dec_y);

                                rgb[0] = (int)b1;
                                rgb[1] = (int)b2;
                                rgb[2] = (int)b3;
                            }

                            #endregion

                            // Row Height-1-j flips j so the southernmost row goes to the bottom.
                            // Bytes are stored blue, green, red, matching the order the reads
                            // above expect.
                            int posD = image_2.RowSizeBytes * (bmp_2.Height - 1 - j) + i * 3;
                            image_2.ImageBytes[posD] = Convert.ToByte(rgb[2]);
                            image_2.ImageBytes[posD + 1] = Convert.ToByte(rgb[1]);
                            image_2.ImageBytes[posD + 2] = Convert.ToByte(rgb[0]);
                        }
                    }

                    image_2.UnlockBitmap();
                    image.UnlockBitmap();

                    //Define el formato de salida
                    string woldfile_extension = string.Empty;
                    ImageFormat imageFormat = ImageFormat.Jpeg;

                    // The format is chosen only after reprojection. The world file then uses
                    // tmp_res for both axes and the lower-left x and upper-right y of the
                    // converted bounds as its origin.
                    rasterFormatToImageFormat(raster_format, out woldfile_extension,
                        out imageFormat); 

                    //Exporta a archivo
                    image_2.m_Bitmap.Save(file_name, imageFormat);

                    //Exporta fichero mundo
                    exportWorldFile(file_name, woldfile_extension, 
                        tmp_res, tmp_res, 
                        tmp_lt_src[0], tmp_rb_src[1]);
                }
                #endregion


                //Exporta prj
                if (prj == true)
                {
                    exportPrj(file_name, _tgtProjection);
                }

            }
            catch (Exception e)
            {
                ControlLogger.Notify(
    EventType.EVENT_TYPE_TRACE_ERROR,
    "Error exporting raster file : " + e.Message);
                throw;
            }
            finally
            {
                OnWriting(new Mivolor.Controls.WriteEventArgs(total, total, "TaskCompleted"));
            }

        }


        /// <summary>
        /// Writes the target projection as WKT next to file_name, replacing its extension with
        /// .prj, so C:\out\map.png gets C:\out\map.prj. An EPSG code other than 0 takes precedence
        /// over the Proj4 text.
        /// </summary>
        public static void exportPrj(
            string file_name,
            ProjectionOsr _tgtProjection
            )
        {
            OSGeo.OSR.SpatialReference dst_srs = new OSGeo.OSR.SpatialReference("");
            string dst_wkt = string.Empty;

            if (_tgtProjection.EPSG != 0)
            {
                dst_srs.ImportFromEPSG(_tgtProjection.EPSG);
                dst_srs.ExportToWkt(out dst_wkt);
            }
            else
            {
                dst_srs.ImportFromProj4(_tgtProjection.Proj4);
                dst_srs.ExportToWkt(out dst_wkt);
            }

            System.IO.StreamWriter prjFile =
                new StreamWriter(file_name.Replace(
                Path.GetExtension(file_name), ".prj"));
            prjFile.WriteLine(dst_wkt);
            prjFile.Close();
        }

        /// <summary>
        /// Exports the world file.
        /// </summary>
        /// <param name="file_name">File name.</param>
        /// <param name="woldfile_extension">Woldfile extension.</param>
        /// <param name="x_res_origen">X resolution origen.</param>
        /// <param name="y_res_origen">Y resolution origen.</param>
        /// <param name="min_x_origen">Min X origen.</param>
        /// <param name="max_y_origen">Max Y origen.</param>
        public static void exportWorldFile(
            string file_name, 
            string woldfile_extension,
            double x_res_origen, 
            double y_res_origen, 
            double min_x_origen, 
            double max_y_origen)
        {
            //exportar world file
            using (FileStream fileStreamTfw = new FileStream(
                file_name.Replace(Path.GetExtension(
                file_name), woldfile_extension), FileMode.Create))
            {
                // The six lines are the x pixel size, two zero rotation terms, the y pixel size
                // negated because rows run southwards, then min_x_origen and max_y_origen as the
                // upper-left position.
                System.IO.StreamWriter wfFile =
                    new StreamWriter(fileStreamTfw);
                // ToString follows the current culture, so a comma decimal separator is replaced
                // by a point: 2,5 is written as 2.5.
                wfFile.WriteLine(
                    x_res_origen.ToString().Replace(",", "."));
                wfFile.WriteLine("0.0");
                wfFile.WriteLine("0.0");
                wfFile.WriteLine("-" + 
                    y_res_origen.ToString().
                    Replace(",", "."));
                wfFile.WriteLine(
                    min_x_origen.ToString().Replace(",", "."));
                wfFile.WriteLine(
                    max_y_origen.ToString().Replace(",", "."));
                wfFile.WriteLine("");

                // Only the FileStream is disposed by the using block, so without this Flush the
                // writer's buffered text would never reach the file.
                wfFile.Flush();

            }
        }


        /// <summary>
        /// Rasters the format to image format.
        /// </summary>
        /// <param name="raster_format">Raster format.</param>
        /// <param name="woldfile_extension">Woldfile extension.</param>
        /// <param name="imageFormat">Image format.</param>
        public static void rasterFormatToImageFormat(
            RASTER_FORMAT raster_format, 
            out string woldfile_extension,
            out System.Drawing.Imaging.ImageFormat imageFormat)
        {
            // GTiff and NOTSUPPORTED both take the default branch and get TIFF with a .tfw world
            // file.
            switch (raster_format)
            {
                case RASTER_FORMAT.JPEG:
                    woldfile_extension = ".jgw";
                    imageFormat = System.Drawing.Imaging.ImageFormat.Jpeg;
                    break;
                case RASTER_FORMAT.PNG:
                    woldfile_extension = ".pgw";
                    imageFormat = System.Drawing.Imaging.ImageFormat.Png;
                    break;
                default:
                    woldfile_extension = ".tfw";
                    imageFormat = System.Drawing.Imaging.ImageFormat.Tiff;
                    break;
            }
        }

        public static void rasterFormatToEncoder(
    RASTER_FORMAT raster_format,
    out string woldfile_extension,
    out System.Windows.Media.Imaging.BitmapEncoder encoder)
        {
            // Mirrors rasterFormatToImageFormat with WPF encoders; each call returns a new
            // encoder, so frames never carry over between exports.
            switch (raster_format)
            {
                case RASTER_FORMAT.JPEG:
                    woldfile_extension = ".jgw";
                    encoder = new JpegBitmapEncoder();
                    break;
                case RASTER_FORMAT.PNG:
                    woldfile_extension = ".pgw";
                    encoder = new PngBitmapEncoder();
                    break;
                default:
                    woldfile_extension = ".tfw";
                    encoder = new TiffBitmapEncoder();
                    break;
            }
        }

        /// <summary>
        /// Blends four corner values with fractional offsets x_dec and y_dec in [0,1). For values
        /// 0, 100, 0, 100 at x_dec 0.5 and y_dec 0.25, the result is 0*0.375 + 100*0.375 + 0*0.125
        /// + 100*0.125 = 50. A band with fewer than four entries throws IndexOutOfRangeException,
        /// which is caught and turned into -9999.
        /// </summary>
        public static double colorBilineal(int[] band, double x_dec, double y_dec)
        {
            try
            {
                double d = ((band[0] * (1 - x_dec) * (1 - y_dec)) + (band[1] * x_dec * (1 - y_dec)) + (band[2] * (1 - x_dec) * (y_dec)) + (band[3] * (x_dec) * (y_dec)));
                return d;
            }
            catch (Exception e)
            {
                Console.WriteLine("Error interpolacion bilineal:" + e.Message);
                return -9999;
            }
        }

        #endregion


        #region Eventos

        /// <summary>
        /// Raised synchronously on the exporting thread through OnWriting. Each event is built from
        /// a count, the total and an optional text key.
        /// </summary>
        public event Mivolor.Controls.RasterImageWriter.WriteEventHandler Writing;

        #endregion

        #region Variables

        /// <summary>
        /// A fixed subfolder name under the user's temp path. GetTempPath ends with a separator, so
        /// plain concatenation forms the path. Only exportImageOld uses it.
        /// </summary>
        private string temp_folder =
            System.IO.Path.GetTempPath() + "FentafenDesktopRasterCache";

        #endregion

        public delegate void WriteEventHandler(Mivolor.Controls.WriteEventArgs evt);

        /// <summary>
        /// Does nothing when no handler is attached, so exports run the same way with or without
        /// listeners.
        /// </summary>
        private void OnWriting(Mivolor.Controls.WriteEventArgs writeEventArg) 
        {
            if (Writing != null) 
            {
                Writing(writeEventArg);
            }
        }  
   }
}
