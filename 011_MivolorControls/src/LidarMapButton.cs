/*
 * Extends DrawPointMapButton so that each drawn point is reported through OnCircleMeasured with
 * its X, Y and the Map, while the feature the draw added is kept in a list. The constructor
 * subscribes to the base draw events. A new draw or an invalidation first deletes the tracked
 * feature from VectorLayer, so the list holds at most one feature. Tool state changes are
 * forwarded to the Map with this button's ToolType.
 */
using System.Collections.Generic;

namespace Mivolor.Controls
{
    public class LidarMapButton : DrawPointMapButton
    {
        #region Events

        public event SingleLidarMeasuredEventHandler OnCircleMeasured;

        #endregion

        #region Properties

        public override bool Pressed
        {
            get { return base.Pressed; }
            set
            {
                // Pressing reports Start and releasing reports None. Nothing is reported while no
                // Map is attached.
                base.Pressed = value;
                if (Map != null)
                {
                    OnToolStateChanged(Pressed ? ToolStates.Start : ToolStates.None);
                }
            }
        }

        private List<Feature> currentTextsFeatures = new List<Feature>();

        #endregion

        #region Constructors

        public LidarMapButton(Map map)
            : base(map)
        {
            ToolType = ToolTypes.LidarMapButton;
            DrawPointEvent += OnCircleDrawn;
            DrawPointInvalidateCurrentOperationEventHandler += OnInvalidateCurrentOperation;
        }

        #endregion

        #region Methods

        private void OnCircleDrawn(object sender, DrawPointEventArgs e)
        {
            // The previous circle's feature is removed before the new one is recorded, which keeps
            // only the latest measurement on the layer.
            ClearFeatures();
            currentTextsFeatures.Add(e.Feature);
            if (OnCircleMeasured != null)
            {
                OnCircleMeasured(this, new SingleLidarMeasuredEventArgs(e.Point.X, e.Point.Y, Map));
            }
            // Reports Start again after each measurement, the same state that pressing the button
            // reports.
            OnToolStateChanged(ToolStates.Start);
        }

        private void OnInvalidateCurrentOperation(object sender, DrawPointEventArgs e)
        {
            ClearFeatures();
        }

        private void ClearFeatures()
        {
            // Deleted features are also dropped from the list, so a repeated call deletes nothing
            // twice.
            if (currentTextsFeatures.Count > 0)
            {
                foreach (var current in currentTextsFeatures)
                {
                    VectorLayer.DeleteFeature(current);
                }
                currentTextsFeatures.Clear();
            }
        }

        protected override void OnToolStateChanged(ToolStates state)
        {
            // The ToolType is sent along so that Map listeners can tell which tool changed state.
            Map.OnToolStateChanged(new ToolStateChangedArgs(ToolType, state));
        }

        #endregion
    }
}
