/*
 * Extends the point button so each placed point becomes an elevation measurement. Its own handler
 * on DrawPointEvent computes the height at the point, adds a text feature showing it at the point,
 * tags the point feature with type and value attributes and raises ElevationMeasured.
 * CurrentFeatures holds the point and its label only while that handler runs, and is emptied at
 * its end. CopyFeatures duplicates point and label features into the current layer.
 */
using System;
using System.Linq;
using System.Collections.Generic;

using Fentafen.Mivolor;
using Mivolor.Controls.Geometries;
using Mivolor.Controls.Vector;

namespace Fentafen.Mivolor.Controls
{
    public class ElevationMapButton : DrawPointMapButton
    {
        #region Variables

        /// <summary>
        /// Sets the unit used to format the measured length for both the label and the attribute.
        /// </summary>
        public SystemOfUnits SystemOfUnits = SystemOfUnits.MetricSystem; 
        private List<Feature> _currentFeatures = new List<Feature>();

        #endregion

        #region SingleValueMeasured event

        public event SingleValueMeasuredEventHandler ElevationMeasured;

        #endregion

        #region Constructor

        public ElevationMapButton(Map map)
            : base(map)
        {
            DrawPointEvent += new DrawPointEventHandler(OnElevationMeasured);
        }

        #endregion

        #region Methods

        public List<Feature> CurrentFeatures
        {
            get
            {
                return _currentFeatures;
            }
        }

        /// <summary>
        /// In Mosaic view the measure starts at 0 and is filled in by the data loader from the
        /// point's map X/Y and the projection name, so without a loader it stays 0 rather than NaN.
        /// Other views read the point's oblique coordinates instead. A NaN result adds no label, no
        /// attributes and raises no event.
        /// </summary>
        private void OnElevationMeasured(object sender, DrawPointEventArgs e)
        {
            double measure = double.NaN;
            Point point = e.Point;
            _currentFeatures.Add(e.Feature);
            if (this.Map.View == ViewType.Mosaic)
            {
                measure = 0;
                if (this.Map.DataLoader != null)
                    this.Map.DataLoader.CalculateElevation(ref measure, point.X, point.Y, this.Map.Projection.Name);
            }
            else
            {
                measure = this.Map.DiscreteImageInfo.CalculateElevationInOblique(point.ObliqueX, point.ObliqueY);
            }
            if (!Double.IsNaN(measure))
            {
                GeographicText geographicText = new GeographicText(point, SystemOfUnits.GetLengthAsString(measure));
                Feature featureText = new Feature(geographicText);
                VectorLayer.AddFeature(featureText);
                _currentFeatures.Add(featureText);

                e.Feature.Attributes.SetAttributte("Type", ParameterType.STRINGTYPE, "ElevationMeasurement");
                e.Feature.Attributes.SetAttributte("Value", ParameterType.STRINGTYPE, SystemOfUnits.GetLengthAsString(measure) + " amsl");

                // Handlers see CurrentFeatures holding two entries, the point feature and its
                // label; the list is cleared right after they return.
                if (this.ElevationMeasured != null)
                    this.ElevationMeasured(this, new SingleValueMeasuredEventArgs(measure, this.Map, true));
            }
            _currentFeatures.Clear();
        }

        /// <summary>
        /// Only empties the list and does not call the base version, so the base invalidate event
        /// is not raised for this button.
        /// </summary>
        public override void InvalidateCurrentOperation()
        {
            _currentFeatures.Clear();
        }

        /// <summary>
        /// Label copies keep their text and get no new FID. Point copies get the layer's symbols
        /// when set and the next FID above the layer's maximum. Bounds update, invalidation and the
        /// repaint request happen once, after all features are added.
        /// </summary>
        public void CopyFeatures(List<Feature> features, SingleValueMeasuredEventArgs e)
        {
            foreach (Feature feature in features)
            {
                if (feature.Geometry is GeographicText)
                {
                    GeographicText geographicText = feature.Geometry as GeographicText;
                    GeographicText newGeographicText = new GeographicText(geographicText, geographicText.Text);
                    Feature featureText = new Feature(newGeographicText);
                    VectorLayer.AddFeature(featureText);
                }
                else if (feature.Geometry is Point)
                {
                    global::Mivolor.Controls.Geometries.Point newPoint = new Point(feature.Geometry as Point);
                    Feature newFeature = new Feature(newPoint);

                    if (Symbols != null && Symbols.Count > 0)
                        newFeature.Symbols = Symbols;

                    if (VectorLayer.Collection.Count > 0)
                    {
                        int max = VectorLayer.Collection.Max(l => l.Geometry.FID);
                        newFeature.Geometry.FID = max + 1;
                    }

                    VectorLayer.AddFeature(newFeature);
                }
            }
            VectorLayer.UpdateBounds();
            VectorLayer.Invalidate(); VectorLayer.EmitRequestRepaint();
        }

        #endregion
    }
}
