using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using OSGeo.OGR;
using Mivolor.Controls.Geometries;

namespace Mivolor.Controls.Vector
{
    /// <summary>
    /// this class models the attributes of vector layers, serving as a connector between
    /// GIS attributes and Mivolor.Controls geometry objects.
    /// </summary>
	public class Attributes
	{
		/// <summary>
		/// Combines values set in memory with those the reader returns for this geometry's FID.
		/// In-memory values and deletions take precedence over the file.
		/// </summary>
		private VectorFileReader _vectorFileReader = null;
        private Mivolor.Controls.Geometries.Geometry _geometry =null;
		private List<Parameter> _parameters = new List<Parameter>();
		/// <summary>
		/// Deleted keys stay listed here so that a file value with the same name is hidden too.
		/// SetAttributte takes a key back out. A key is recorded once, however often it is deleted.
		/// </summary>
		private List<string> _removedParameters = new List<string>();
        /// <summary>
        /// Single-entry cache used only by GetCachedParameter. It holds the last key looked up in
        /// the file and its value, which is empty when the file had none.
        /// </summary>
        private string _cachedKey;
        private string _cachedValue;

        public Attributes()
        {
        }
        public Attributes(VectorFileReader vectorFileReader, Mivolor.Controls.Geometries.Geometry geometry)
        {
            _vectorFileReader = vectorFileReader;
            _geometry = geometry;
        }


		/// <summary>Deletes the attribute with the specified key from the current instance.</summary>
		/// <param name="key">
		/// The key of the attribute to delete.		/// </param>		
		public void DeleteAttribute(string key)
		{
			lock(this)
			{
                _parameters.RemoveAll(Parameter=>Parameter.NAME == key);
				if(!_removedParameters.Contains(key))
				{
					_removedParameters.Add(key);
				}

			}
		}
        /// <summary>Sets the attribute with the specified key to the given value.</summary>
		/// <param name="key">
        /// <param name="ParameterType">
        /// <param name="value">
		/// The key of the attribute to change.		/// </param>
		public void SetAttributte(string key, int ParameterType, string value)
		{
			lock(this)
			{
				if(_removedParameters.Contains(key))
				{
					_removedParameters.Remove(key);
				}
                // Dropping any earlier entry first keeps at most one in-memory value per key.
                _parameters.RemoveAll(Parameter=>Parameter.NAME == key);
                _parameters.Add(new Parameter(key, ParameterType, value));
			}
		}

        /// <summary>Gets the attributes of feature,LAYER INDEP  </summary>
		/// <value>
		/// An array containing the parameters of the attributes.
		/// </value>
		public ReadOnlyCollection<Parameter> Parameters
		{
			get
			{
				lock(this)
				{
					// A new list is built on each call, so the returned collection is a snapshot
					// that later sets and deletes do not change.
					List<Parameter> parameters = new List<Parameter>();
                    //re add added parameters
                    foreach (Parameter param in _parameters)
                    {
                        if (!_removedParameters.Contains(param.NAME))
                        {
                            parameters.Add(param);
                        }

                    }

					if (_vectorFileReader != null )
					{
                        // The file is read again on every call. When a reader is set, the geometry
                        // must be set too, since its FID selects the row.
                        List<Parameter> fileParameters = _vectorFileReader.getAttributes(_geometry.FID);
                        if (fileParameters != null)
						{
							foreach(Parameter parameter in fileParameters)
							{
								// A file value is added only when no in-memory value has the same
								// name, so a key set in memory always shows the in-memory value.
								if(parameters.FindIndex(Parameter=>Parameter.NAME == parameter.NAME) == -1 && !_removedParameters.Contains(parameter.NAME))
								{
									parameters.Add(parameter);
								}
							}
						}
					}
					return parameters.AsReadOnly();
				}
			}
		}

		/// <summary>Gets the attribute with the specified key from the current instance.</summary>
		/// <param name="key">
		/// The key of the attribute to retrieve.		/// </param>
		/// <returns>
		/// A string containing the value of the attribute.		/// </returns>
		public string GetAttribute(string key)
		{
			lock(this)
			{
                // Lookup order is deleted keys, then in-memory values, then the file. An empty
                // string stands for a deleted key and for a missing key alike.
                if (_removedParameters.Contains(key))
                {
                    return string.Empty;
                }
                
				Parameter parameter = _parameters.Find(Parameter=>Parameter.NAME == key);
				if(parameter != null)
				{
					return parameter.VALUE;
				}
                //should get from the file.
                if (_vectorFileReader != null)
                {
                    List<Parameter> vectorFileParameters = _vectorFileReader.getAttributes(_geometry.FID);
                    parameter = vectorFileParameters == null ? null : vectorFileParameters.Find(Parameter => Parameter.NAME == key);
                    if (parameter != null)
                    {
                        return parameter.VALUE;
                    }

                }
                return string.Empty;
			}
		}

        /// <summary>Gets the attribute with the specified key from the current instance.</summary>
        /// <param name="key">
        /// The key of the attribute to retrieve.		/// </param>
        /// <returns>
        /// A string containing the value of the attribute.		/// </returns>
        public string GetCachedParameter(string key)
        {
            lock (this)
            {
                if (_removedParameters.Contains(key))
                {
                    return string.Empty;
                }

                Parameter parameter = _parameters.Find(Parameter => Parameter.NAME == key);
                if (parameter != null)
                {
                    return parameter.VALUE;
                }

                // In-memory values are checked before the cache, so a later SetAttributte is seen
                // at once. Only file values are cached.
                if (_cachedKey != null && _cachedKey.Equals(key))
                {
                    return _cachedValue;
                }
                // A miss is cached as an empty string too, so repeated lookups of an absent key do
                // not read the file again. Alternating between two keys reads it every time.
                _cachedKey = key;
                _cachedValue = string.Empty;

                if (_vectorFileReader != null)
                {
                    List<Parameter> vectorFileParameters = _vectorFileReader.getAttributes(_geometry.FID);
                    parameter = vectorFileParameters == null ? null : vectorFileParameters.Find(Parameter => Parameter.NAME == key);
                    if (parameter != null)
                    {
                        _cachedValue = parameter.VALUE;
                    }
                }
                return _cachedValue;
            }
        }

	}
}
