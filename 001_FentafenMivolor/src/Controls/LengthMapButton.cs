/*
 * Measures a drawn line: each time the inherited line drawing raises its event, the line's
 * Mercator length is shown as a text label at the last point and reported through
 * OnLengthMeasured, and on the final point it is stored in the line's attributes.
 */
using System;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

namespace Fentafen.Mivolor.Controls
{
    public class LengthMapButton : DrawLineStringMapButton
    {
        public event SingleValueMeasuredEventHandler OnLengthMeasured;
        /// <summary>
        /// Chooses the units used to format the label and attribute text.
        /// </summary>
        public SystemOfUnits SystemOfUnits = SystemOfUnits.MetricSystem;

        public LengthMapButton(Map map)
            : base(map)
        {
            DrawLineStringEvent += new DrawLineStringEventHandler(OnLineStringDrawn);
        }

        void OnLineStringDrawn(object sender, DrawLineStringEventArgs e)
        {
            // The drawn feature must hold a LineString; any other geometry makes the cast null and
            // this throws.
            double length = (((e.Feature).Geometry as global::Mivolor.Controls.Geometries.LineString).MercatorLength);

            // A label is added on every event, not only the final one, and is tracked in
            // CurrentFeatures and AllFeatures as well as the layer.
            Feature feature = new Feature(new global::Mivolor.Controls.Geometries.GeographicText(e.LastPoint, SystemOfUnits.GetLengthAsString(length)));
            VectorLayer.AddFeature(feature);
            CurrentFeatures.Add(feature);
            AllFeatures.Add(feature);

            if (OnLengthMeasured != null)
            {
                OnLengthMeasured(this, new SingleValueMeasuredEventArgs(length, Map, e.IsFinalPoint));
            }

            if (e.IsFinalPoint)
            {
                e.Feature.Attributes.SetAttributte("Type", global::Mivolor.Controls.Vector.ParameterType.STRINGTYPE, "LengthMeasurement");
                e.Feature.Attributes.SetAttributte("Value", global::Mivolor.Controls.Vector.ParameterType.STRINGTYPE, SystemOfUnits.GetLengthAsString(length) + " (straight line)");
            }
        }
    }
}
