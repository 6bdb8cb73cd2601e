/*
 * Builds Filter Encoding 1.1.0 XML fragments: a PropertyIsLike comparison using '*', '#' and '!'
 * as wildcard, single character and escape, and a FeatureId selection.
 */
namespace Fentafen.Mivolor.Layers.Vector.WFS
{
    public class PropertyIsLikeFilter_FE1_1_0 : OGCFilterBase, IFilter
    {
        public PropertyIsLikeFilter_FE1_1_0(string propertyName, string arg) : base(new[] { propertyName, arg })
        {}

        #region IVectorLayerFilter Members

        public string Encode()
        {
            // _Args[0] is the property name and _Args[1] the pattern, in the order the constructor
            // passes them; both are inserted as given.
            return "\r\n            <PropertyIsLike wildCard='*' singleChar='#' escapeChar='!'>\r\n                <PropertyName>" + _Args[0] + "</PropertyName>\r\n                <Literal>" + _Args[1] + "</Literal>\r\n            </PropertyIsLike>";
        }

        #endregion
    }

    public class FeatureIdFilter_FE1_1_0 : OGCFilterBase, IFilter
    {
        public FeatureIdFilter_FE1_1_0(string id) : base(new[] { id }) { }

        #region IVectorLayerFilter Members

        public string Encode()
        {
            return "<FeatureId fid=\"" + _Args[0] + "\"/>";
        }

        #endregion

    }
}
