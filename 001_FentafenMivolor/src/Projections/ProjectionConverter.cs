/*
 * Reprojects coordinates between the two DotSpatial projections held in srcSrid and tgtSrid. The
 * Projection-based constructor also checks whether the source is an OSGB 1936 Transverse Mercator
 * grid. If it is, the constructor prepares a second set of projections and sets isOSGBProj, which
 * sends the single-coordinate convert through convertOSGB. Both convert overloads write
 * reprojected values back into the caller's array or list. The two test methods build their own
 * projections from fixed parameters, print to the console and leave instance state untouched.
 */
using System;
using Fentafen.Mivolor.Geometries;
using System.Reflection;
using System.Collections.Generic;
namespace Fentafen.Mivolor.Projections
{
	public class ProjectionConverter
	{
		public DotSpatial.Projections.ProjectionInfo srcSrid;
		public DotSpatial.Projections.ProjectionInfo tgtSrid;
		public bool isOSGBProj= false;
		/// <summary>
		/// Assigned only in the OSGB branch of the Projection-based constructor and null otherwise,
		/// so convertOSGB needs that branch to have run.
		/// </summary>
		private DotSpatial.Projections.ProjectionInfo osgbSrcSrid, geoOsgbtgtSrid, wgs84Srid,mstgtSrid;
		static object lockObject = new object();
		public bool is3003 = false;
		public bool is3004 = false;
		public ProjectionConverter(DotSpatial.Projections.ProjectionInfo _srcSrid, DotSpatial.Projections.ProjectionInfo _tgtSrid)
		{
			srcSrid = _srcSrid;
			tgtSrid = _tgtSrid;
		}
		
		public ProjectionConverter(Projection _srcProj, Projection _tgtProj)
		{
			srcSrid = DotSpatial.Projections.ProjectionInfo.FromProj4String(_srcProj.Proj4);
			tgtSrid = DotSpatial.Projections.ProjectionInfo.FromProj4String(_tgtProj.Proj4);
			string srcDatum = srcSrid.GeographicInfo.Datum.Name;
			string srcTransform = string.Empty;
			if(srcSrid.Transform != null)
			{
				// Only the part of the transform name before the first semicolon is kept. A null
				// Transform leaves srcTransform empty, so the OSGB check below then fails.
				srcTransform =srcSrid.Transform.Name.Contains(";")?srcSrid.Transform.Name.Split(new char[]{';'},StringSplitOptions.RemoveEmptyEntries)[0]:srcSrid.Transform.Name;
			}
			string srcEpsg = _srcProj.EPSG;
			string tgtEpsg = _tgtProj.EPSG;
			// The datum name or the human-readable name must contain both OSGB and 1936, matched
			// case-sensitively. The transform name must also contain TRANSVERSE and MERCATOR in
			// any case.
			if((srcDatum.IndexOf("OSGB")>-1 &&  srcDatum.IndexOf("1936")>-1 && srcTransform.ToUpper().IndexOf("TRANSVERSE")>-1 && srcTransform.ToUpper().IndexOf("MERCATOR")>-1)
		   ||(_srcProj.HumanName.IndexOf("OSGB")>-1 &&  _srcProj.HumanName.IndexOf("1936")>-1 && srcTransform.ToUpper().IndexOf("TRANSVERSE")>-1 && srcTransform.ToUpper().IndexOf("MERCATOR")>-1))
			{
				
				// The +nadgrids file path is relative, so it depends on the process's current
				// directory.
				osgbSrcSrid = DotSpatial.Projections.ProjectionInfo.FromProj4String("+proj=tmerc +lat_0=49 +lon_0=-2 +k=0.9996012717 +x_0=400000 +y_0=-100000 +ellps=airy +towgs84=446.448,-125.157,542.060,0.1502,0.2470,0.8421,-20.4894 +nadgrids=./OSTN02_NTv2.gsb +units=m +no_defs");
				geoOsgbtgtSrid = DotSpatial.Projections.ProjectionInfo.FromProj4String("+proj=latlong +ellps=WGS84 +towgs84=0,0,0 +nodefs");
				wgs84Srid = DotSpatial.Projections.ProjectionInfo.FromEpsgCode(4326);
				// The second stage ends in EPSG 3785, so OSGB output is in that projection
				// whatever tgtSrid holds.
				mstgtSrid = DotSpatial.Projections.ProjectionInfo.FromEpsgCode(3785);
				isOSGBProj = true;
			}
		
			
			
		}
	
		
		
		/// <summary>
		/// Returns a new three-element array with the reprojected x and y and z set to 0, or null
		/// for null input. The input needs x then y, and it is overwritten too, because
		/// ReprojectPoints works in place.
		/// </summary>
		public double[] convert(double[] coordinate)
		{
			double[] ret = new double[3];
			if(coordinate == null)
			{
				return null;
			}
		    if(isOSGBProj == true)
			{
				ret=convertOSGB(coordinate);
			}
			else
			{
				
				{
					// The start index 0 and count 1 reproject only the first x,y pair.
					DotSpatial.Projections.Reproject.ReprojectPoints(coordinate, new double[]{0},srcSrid, tgtSrid,0, 1);
					ret[0] = coordinate[0];
				    ret[1] = coordinate[1];
				    ret[2] = 0;
				}
			}
			return ret;
		}
		
		/// <summary>
		/// Packs all vertices into one interleaved array: for (1,2) and (3,4), coordinates is
		/// [1,2,3,4] and zs is [0,0]. It always goes straight from srcSrid to tgtSrid, without the
		/// OSGB two-stage path. Each list entry is then replaced with a new Point.
		/// </summary>
		public void convert(List<Point> vertices)
		{
			double[] coordinates = new double[vertices.Count*2];
			double[] zs = new double[vertices.Count];
			for(int i =0; i < vertices.Count; i++)
			{
				coordinates[i*2] = vertices[i].X;
				coordinates[i*2+1] = vertices[i].Y;
				zs[i] = 0;
			}
			DotSpatial.Projections.Reproject.ReprojectPoints(coordinates, zs, srcSrid, tgtSrid,0, vertices.Count);
			for(int i =0; i < vertices.Count; i++)
			{
				vertices[i] = new Point(coordinates[i*2],coordinates[i*2+1]);
			}
		}
		
		/// <summary>
		/// Goes from the grid-based OSGB projection to WGS84 latitude/longitude, then from EPSG
		/// 4326 to EPSG 3785. Each stage overwrites the caller's array.
		/// </summary>
		public double[] convertOSGB(double[] coordinate)
		{
			double[] ret = new double[3];
			if(coordinate == null)
			{
				return null;
			}
			DotSpatial.Projections.Reproject.ReprojectPoints(coordinate, new double[]{0},osgbSrcSrid, geoOsgbtgtSrid,0, 1);
			DotSpatial.Projections.Reproject.ReprojectPoints(coordinate, new double[]{0},wgs84Srid, mstgtSrid,0, 1);
			ret[0] = coordinate[0];
		   ret[1] = coordinate[1];
		    ret[2] = 0;
		return ret;
		}
		
		/// <summary>
		/// Prints three sample grid coordinates converted to latitude/longitude. It then reprojects
		/// those results from EPSG 4326 back into the OSGB projection and prints the round-trip
		/// values.
		/// </summary>
		public void testOSGB()
		{
			
			DotSpatial.Projections.ProjectionInfo osgbSrcSrid = DotSpatial.Projections.ProjectionInfo.FromProj4String("+proj=tmerc +lat_0=49 +lon_0=-2 +k=0.9996012717 +x_0=400000 +y_0=-100000 +ellps=airy +towgs84=446.448,-125.157,542.060,0.1502,0.2470,0.8421,-20.4894 +nadgrids=./OSTN02_NTv2.gsb +units=m +no_defs");
			DotSpatial.Projections.ProjectionInfo geoOsgbtgtSrid = DotSpatial.Projections.ProjectionInfo.FromProj4String("+proj=latlong +ellps=WGS84 +towgs84=0,0,0 +nodefs");
			DotSpatial.Projections.ProjectionInfo gmTgtSrid = DotSpatial.Projections.ProjectionInfo.FromProj4String("+proj=merc +lon_0=0 +k=1 +x_0=0 +y_0=0 +a=6378137 +b=6378137 +towgs84=0,0,0 +units=m +no_defs");
			DotSpatial.Projections.ProjectionInfo wgs84Srid = DotSpatial.Projections.ProjectionInfo.FromEpsgCode(4326);
			
			double[] osgb0 = new double[]{491048.561,186181.32};
			double[] osgb1 = new double[]{506461.484,180575.594};
			double[] osgb2 = new double[]{489272.796,180243.466};
			
			DotSpatial.Projections.Reproject.ReprojectPoints(osgb0, new double[]{0},osgbSrcSrid, geoOsgbtgtSrid,0, 1);
			DotSpatial.Projections.Reproject.ReprojectPoints(osgb1, new double[]{0},osgbSrcSrid, geoOsgbtgtSrid,0, 1);
			DotSpatial.Projections.Reproject.ReprojectPoints(osgb2, new double[]{0},osgbSrcSrid, geoOsgbtgtSrid,0, 1);
			Console.WriteLine(osgb0[0]+", "+osgb0[1]);
			Console.WriteLine(osgb1[0]+", "+osgb1[1]);
			Console.WriteLine(osgb2[0]+", "+osgb2[1]);
			DotSpatial.Projections.Reproject.ReprojectPoints(osgb0, new double[]{0},wgs84Srid, osgbSrcSrid,0, 1);
			DotSpatial.Projections.Reproject.ReprojectPoints(osgb1, new double[]{0},wgs84Srid, osgbSrcSrid,0, 1);
			DotSpatial.Projections.Reproject.ReprojectPoints(osgb2, new double[]{0},wgs84Srid, osgbSrcSrid,0, 1);
			Console.WriteLine(osgb0[0]+", "+osgb0[1]);
			Console.WriteLine(osgb1[0]+", "+osgb1[1]);
			Console.WriteLine(osgb2[0]+", "+osgb2[1]);
			
			
		}
		/// <summary>
		/// Sets the process-wide current directory to the executing assembly's folder, and the
		/// change persists after return. The relative ./ grid files below are then looked up there.
		/// CodeBase is a URI string, so it goes through Uri, whose LocalPath gives a file system
		/// path.
		/// </summary>
		public void testGaussBoaga()
		{
			
			string fullPath;
			string tmp = Assembly.GetExecutingAssembly().GetName().CodeBase;
			fullPath = System.IO.Path.GetDirectoryName(tmp) ;
			
			Uri uri = new Uri(fullPath);
			System.Environment.CurrentDirectory = uri.LocalPath;
			
			string gbW =
				"+proj=tmerc +lat_0=0 +lon_0=9 +k=0.999600 +x_0=1500000 +y_0=0 +ellps=intl +units=m"; // West Zone (3003)
			
			string gbE =
				"+proj=tmerc +lat_0=0 +lon_0=15 +k=0.999600 +x_0=2520000 +y_0=0 +ellps=intl +units=m"; // East Zone (3004)
			string est = "+proj=latlong +pm=rome +ellps=intl";
			string west = "+proj=longlat +ellps=intl +pm=rome +no_defs +nadgrids=./3516616_47271844_R40_E89.gsb";
			string wgs = "+proj=longlat +ellps=intl +pm=rome +no_defs +nadgrids=./3516616_47271844_R40_E89.gsb";
			
			string target = "+proj=latlong +ellps=WGS84 +nodefs";
			
			DotSpatial.Projections.ProjectionInfo srcW = DotSpatial.Projections.ProjectionInfo.FromProj4String(gbE);
			DotSpatial.Projections.ProjectionInfo srcE = DotSpatial.Projections.ProjectionInfo.FromProj4String(gbW);
			DotSpatial.Projections.ProjectionInfo srcEst = DotSpatial.Projections.ProjectionInfo.FromProj4String(est);
			DotSpatial.Projections.ProjectionInfo srcWest = DotSpatial.Projections.ProjectionInfo.FromProj4String(west);
			DotSpatial.Projections.ProjectionInfo srcWgs = DotSpatial.Projections.ProjectionInfo.FromProj4String(wgs);
			DotSpatial.Projections.ProjectionInfo tgt = DotSpatial.Projections.ProjectionInfo.FromProj4String(target);
			DotSpatial.Projections.ProjectionInfo gmTgtSrid = DotSpatial.Projections.ProjectionInfo.FromProj4String("+proj=merc +lon_0=0 +k=1 +x_0=0 +y_0=0 +a=6378137 +b=6378137 +towgs84=0,0,0 +units=m +no_defs");
			
			double[] westVertex = new double[]{2789841.0,4471128.0};
			double[] eastVertex = new double[]{1392345.0,4990282.0};
			// Each vertex takes two steps. First it goes from Transverse Mercator to Rome-meridian
			// geographic coordinates on the international ellipsoid. Then it goes from
			// Rome-meridian coordinates with the grid shift file to WGS84 latitude/longitude.
			DotSpatial.Projections.Reproject.ReprojectPoints(westVertex,new double[]{0},srcW, srcEst,0, 1);
			DotSpatial.Projections.Reproject.ReprojectPoints(westVertex,new double[]{0},srcWest,tgt,0, 1);
			DotSpatial.Projections.Reproject.ReprojectPoints(eastVertex,new double[]{0},srcE,srcEst,0, 1);
			DotSpatial.Projections.Reproject.ReprojectPoints(eastVertex,new double[]{0},srcWgs,tgt,0, 1);
			Console.WriteLine("east:"+westVertex[0]+", "+westVertex[1]);
			Console.WriteLine("west:"+eastVertex[0]+", "+eastVertex[1]);
			
		}
	}
}
