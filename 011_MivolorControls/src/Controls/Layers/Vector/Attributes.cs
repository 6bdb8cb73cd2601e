/*
 * Presents the attributes of one geometry as local edits layered over values from a vector file
 * reader, which are looked up by the geometry's FID. Set values are kept in a local list, and
 * deleted keys go into a removed set that hides both local and reader values for that key. Each
 * read checks the removed set first, then local values, then the reader. Every member locks on the
 * instance, so the two lists and the cache are changed together.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Mivolor.Controls.Geometries;

namespace Mivolor.Controls.Controls.Layers.Vector
{
    public class Attributes
    {
        /// <summary>
        /// May be null, as with the parameterless constructor, in which case only locally set
        /// values are visible.
        /// </summary>
        private VectorFileReader _vectorFileReader;
        /// <summary>
        /// Its FID is read whenever the reader is consulted, so it must be non-null if a reader is
        /// given.
        /// </summary>
        private IGeometry _geometry;

        private List<Parameter> _parameters = new List<Parameter>();
        /// <summary>
        /// Keys deleted by the caller; a key here masks any value the reader still has for it.
        /// </summary>
        private List<string> _removedParameters = new List<string>();

        public Attributes() { }

        public Attributes(VectorFileReader vectorFileReader,IGeometry geometry)
        {
            _vectorFileReader = vectorFileReader;
            _geometry = geometry;
        }

        /// <summary>
        /// The key is recorded even if no local value existed, so that a value coming only from the
        /// reader is hidden too.
        /// </summary>
        public void DeleteAttribute(string key)
        {
            lock (this)
            {
                _parameters.RemoveAll(Parameter => Parameter.NAME == key);
                if(!_removedParameters.Contains(key))
                    _removedParameters.Add(key);
            }
        }

        /// <summary>
        /// The key is taken out of the removed set and any older local value is replaced, so each
        /// key has at most one local entry.
        /// </summary>
        public void SetAttributte(string key,int ParameterType,string value)
        {
            lock (this)
            {
                if(_removedParameters.Contains(key))
                    _removedParameters.Remove(key);

                _parameters.RemoveAll(Parameter => Parameter.NAME == key);
                _parameters.Add(new Parameter(key, ParameterType, value));
            }
            
        }

        /// <summary>
        /// Builds a new list on each call: local values come first, then reader values whose names
        /// are not already present and not deleted. For example, if the reader has A=1 and B=2, and
        /// the caller calls SetAttributte("B", t, "5") and then DeleteAttribute("A"), the result
        /// holds only B=5.
        /// </summary>
        public System.Collections.ObjectModel.ReadOnlyCollection<Parameter> Parameters
        {
            get
            {
                lock (this)
                {
                    List<Parameter> temp = new List<Parameter>();

                    foreach (Parameter p in _parameters)
                        if (!_removedParameters.Contains(p.NAME))
                            temp.Add(p);

                    if (_vectorFileReader != null)
                    {
                        List<Parameter> backupParameters = _vectorFileReader.getAttributes(this._geometry.FID);
                        if (backupParameters != null)
                        {
                            foreach (Parameter param in backupParameters)
                            {
                                if (temp.FindIndex(Parameter => Parameter.NAME == param.NAME) == -1)
                                {
                                    if (!_removedParameters.Contains(param.NAME))
                                        temp.Add(param);
                                }
                            }
                        }
                    }

                    return temp.AsReadOnly();
                }
            }
        }

        /// <summary>
        /// Returns an empty string both for a deleted or unknown key and for a stored empty value,
        /// so callers cannot tell these cases apart.
        /// </summary>
        public string GetAttribute(string key)
        {
            lock (this)
            {
                if (_removedParameters.Contains(key))
                    return string.Empty;

                Parameter Parameter = _parameters.Find(Parameter => Parameter.NAME == key);

                if (Parameter != null)
                    return Parameter.VALUE;

                if (_vectorFileReader != null)
                {
                    List<Parameter> parameters = _vectorFileReader.getAttributes(this._geometry.FID);
                    // As in the Parameters getter, the reader may return no list for this FID.
                    if (parameters != null)
                        Parameter = parameters.Find(Parameter => Parameter.NAME == key);

                    if (Parameter != null)
                        return Parameter.VALUE;
                }

                return string.Empty;
            }
        }

        /// <summary>
        /// A one-entry cache of the last key looked up in the reader, and its result, for
        /// GetCachedParameter.
        /// </summary>
        private string _cachedKey = null;
        private string _cachedValue = null;

        /// <summary>
        /// Same lookup order as GetAttribute, but the reader's answer for the last key is
        /// remembered, including a miss stored as an empty string. The cache is replaced only when
        /// a different key reaches this step.
        /// </summary>
        public string GetCachedParameter(string key)
        {
            lock (this)
            {
                if (_removedParameters.Contains(key))
                    return string.Empty;

                Parameter Parameter = _parameters.Find(Parameter => Parameter.NAME == key);

                if (Parameter != null)
                    return Parameter.VALUE;

                // The removed and local checks above run before this point, so later deletes or
                // sets for the cached key still take effect.
                if (_cachedKey != null && _cachedKey.Equals(key))
                    return _cachedValue;

                _cachedKey = key;
                _cachedValue = string.Empty;

                if (_vectorFileReader != null)
                {
                    List<Parameter> parameters = _vectorFileReader.getAttributes(this._geometry.FID);
                    if (parameters != null)
                        Parameter = parameters.Find(Parameter => Parameter.NAME == key);

                    if (Parameter != null)
                        _cachedValue = Parameter.VALUE;
                }

                return _cachedValue;
            }
        }
    }
}
