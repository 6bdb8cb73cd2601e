using System;

namespace Fentafen.Mivolor.Layers.WMS
{
	/// <summary>
	/// This contains snapshot WMS capabilities info.
	/// </summary>
	[Serializable()]
	public class WMSClientSnapshot
	{
		private double[] _bounds;
		private String _onlineResource;
		private String _crs;
		private String _version;
		private String _resourceType;

		/// <summary>
		/// Initializes the snapshot
		/// </summary>
		public WMSClientSnapshot() { }

		/// <summary>
		/// Initializes the snapshot
		/// </summary>
		/// <param name="bounds"></param>
		/// <param name="onlineResource"></param>
		/// <param name="onlineResourceType"></param>
		/// <param name="crs"></param>
		/// <param name="version"></param>
		public WMSClientSnapshot(double[] bounds, String onlineResource, String onlineResourceType, String crs, String version)
		{
			// Bounds is kept by reference, not copied, so later changes to the caller's array show
			// through the Bounds property.
			_bounds = bounds;
			_onlineResource = onlineResource;
			_resourceType = onlineResourceType;
			_crs = crs;
			_version = version;
		}

		/// <summary>
		/// Values are fixed at construction because there are no setters. The parameterless
		/// constructor leaves every field null.
		/// </summary>
		public double[] Bounds
		{
			get { return _bounds; }
		}

		public String OnlineResource
		{
			get { return _onlineResource; }
		}
		
		public String ResourceType
		{
			get { return _resourceType; }
		}

		public String CRS
		{
			get { return _crs; }
		}

		public String Version
		{
			get { return _version; }
		}
	}
}
