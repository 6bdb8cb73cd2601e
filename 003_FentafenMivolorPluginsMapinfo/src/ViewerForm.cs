/*
 * Wraps one map-frame control that fills the window and lets a host drive it through public
 * methods: reading view corner coordinates, adding and styling layers and vertexes, and redrawing
 * views. Most methods pass their arguments straight to the control. The rest return values that
 * event handlers, subscribed in the constructor, store in fields: the last selected point, the
 * last saved measurement with its table and field, the layout, the oblique id per view, the
 * overlay permission, the main-view center and a per-view extent-change flag. The host is expected
 * to poll these getters. Closing the window only hides it, so the instance and its stored values
 * outlive the close. View indexes are 1-based, so stored arrays are read at viewIndex - 1.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using System.ComponentModel;

namespace Fentafen.Mivolor.Plugins.Mapinfo {
	public class ViewerForm : Form {
		private IContainer components;
		private Fentafen.Mivolor.Controls.Ext.MultiMapFrame mivolorViewer1;
		/// <summary>
		/// One slot per view, read at viewIndex - 1, so view indexes 1 to 6 fit. ObliqueLoaded
		/// fills a slot, and until that happens GetObliqueName returns the initial value.
		/// </summary>
		private string[] obliquename = new string[6] { "", "", "", "", "", "" };
		/// <summary>
		/// Change flags for view indexes 1 to 5, read at viewIndex - 1. ExtentChanged sets a flag
		/// and GetExtentChanged clears it. Any index outside 1 to 5 throws IndexOutOfRangeException
		/// in either place.
		/// </summary>
		private bool[] extentchanged = new bool[5];
		private string layout = "";
		/// <summary>
		/// These keep "&lt;None&gt;" until a measurement arrives while the control's save button is
		/// checked.
		/// </summary>
		private string currentTablename = "<None>";
		private string currentFieldname = "<None>";
		/// <summary>
		/// Changed only by extent changes on the main view, and 0 until the first one arrives.
		/// </summary>
		private double centerx;
		private double centery;
		/// <summary>
		/// Changed only by SelectedPointChanged. Nothing here asks the control for the selection.
		/// </summary>
		private double lastselectedx;
		private double lastselectedy;
		/// <summary>
		/// Holds the value from the latest OverlaysPermissionChanged event, and false before any
		/// arrives.
		/// </summary>
		private bool overlay = false;
		/// <summary>
		/// Changed together with the table and field names, so all three describe the same saved
		/// measurement.
		/// </summary>
		private double lastMeasure = 0.0;
		
		public ViewerForm() {
			// Must run first: InitializeComponent creates mivolorViewer1, and the lines below would
			// otherwise dereference null.
			InitializeComponent();
			this.mivolorViewer1.BackColor = SystemColors.Control;
			// Dock Fill makes the control track the client area, so the fixed Size below is only
			// its starting size.
			this.mivolorViewer1.Dock = DockStyle.Fill;
			this.mivolorViewer1.ForeColor = SystemColors.ControlText;
			this.mivolorViewer1.Location = new Point(0, 0);
			this.mivolorViewer1.Name = "mivolorViewer1";
			this.mivolorViewer1.Size = new Size(518, 478);
			this.mivolorViewer1.TabIndex = 3;
			this.mivolorViewer1.SelectedPointChanged += new Controls.Ext.MultiMapFrame.SelectedPointChangedEventHandler(this.mivolorViewer1_SelectedPointChanged);
			// All seven measurement events (area, distance, height, location X and Y, elevation
			// and bearing) go to the same handler. The stored measure therefore records no kind
			// apart from its table and field names.
			this.mivolorViewer1.AreaMeasured += new Controls.Ext.MultiMapFrame.AreaMeasuredEventHandler(this.mivolorViewer1_Measured);
			this.mivolorViewer1.DistanceMeasured += new Controls.Ext.MultiMapFrame.DistanceMeasuredEventHandler(this.mivolorViewer1_Measured);
			this.mivolorViewer1.HeightMeasured += new Controls.Ext.MultiMapFrame.HeightMeasuredEventHandler(this.mivolorViewer1_Measured);
			this.mivolorViewer1.LocationYMeasured += new Controls.Ext.MultiMapFrame.LocationYMeasuredEventHandler(this.mivolorViewer1_Measured);
			this.mivolorViewer1.ReloadOverlaysClicked += new Controls.Ext.MultiMapFrame.ReloadOverlaysClickedEventHandler(this.mivolorViewer1_ReloadOverlaysClicked);
			this.mivolorViewer1.ElevationMeasured += new Controls.Ext.MultiMapFrame.ElevationMeasuredEventHandler(this.mivolorViewer1_Measured);
			this.mivolorViewer1.MouseEnter += new EventHandler(this.mivolorViewer1_MouseEnter);
			this.mivolorViewer1.BearingMeasured += new Controls.Ext.MultiMapFrame.BearingMeasuredEventHandler(this.mivolorViewer1_Measured);
			this.mivolorViewer1.LayoutChanged += new Controls.Ext.MultiMapFrame.LayoutChangedEventHandler(this.mivolorViewer1_LayoutChanged);
			this.mivolorViewer1.ExtentChanged += new Controls.Ext.MultiMapFrame.ExtentChangedEventHandler(this.mivolorViewer1_ExtentChanged);
			this.mivolorViewer1.ModeChanged += new Controls.Ext.MultiMapFrame.ModeChangedEventHandler(this.mivolorViewer1_ModeChanged);
			this.mivolorViewer1.LocationXMeasured += new Controls.Ext.MultiMapFrame.LocationXMeasuredEventHandler(this.mivolorViewer1_Measured);
			this.mivolorViewer1.ObliqueLoaded += new Controls.Ext.MultiMapFrame.ObliqueLoadedEventHandler(this.mivolorViewer1_ObliqueLoaded);
			this.mivolorViewer1.OverlaysPermissionChanged += new Controls.Ext.MultiMapFrame.OverlaysPermissionChangedEventHandler(this.mivolorViewer1_OverlaysPermissionChanged);
			// The control becomes a child only after it is configured. Being a child also makes
			// the form's disposal dispose it.
			this.Controls.Add(this.mivolorViewer1);
		}
		
		public void GoToCoord(double x, double y) {
			this.mivolorViewer1.GoToCoord(x, y);
		}
		
		/// <summary>
		/// These getters and the Total ones below return one corner coordinate per call straight
		/// from the control. Nothing is stored, so every call reflects the control's current state.
		/// </summary>
		public double GetVisibleULx(int viewIndex) {
			return this.mivolorViewer1.GetVisibleULx(viewIndex);
		}
		
		public double GetVisibleULy(int viewIndex) {
			return this.mivolorViewer1.GetVisibleULy(viewIndex);
		}
		
		public double GetVisibleURx(int viewIndex) {
			return this.mivolorViewer1.GetVisibleURx(viewIndex);
		}
		
		public double GetVisibleURy(int viewIndex) {
			return this.mivolorViewer1.GetVisibleURy(viewIndex);
		}
		
		public double GetVisibleLLx(int viewIndex) {
			return this.mivolorViewer1.GetVisibleLLx(viewIndex);
		}
		
		public double GetVisibleLLy(int viewIndex) {
			return this.mivolorViewer1.GetVisibleLLy(viewIndex);
		}
		
		public double GetVisibleLRx(int viewIndex) {
			return this.mivolorViewer1.GetVisibleLRx(viewIndex);
		}
		
		public double GetVisibleLRy(int viewIndex) {
			return this.mivolorViewer1.GetVisibleLRy(viewIndex);
		}
		
		public double GetTotalULx(int viewIndex) {
			return this.mivolorViewer1.GetTotalULx(viewIndex);
		}
		
		public double GetTotalULy(int viewIndex) {
			return this.mivolorViewer1.GetTotalULy(viewIndex);
		}
		
		public double GetTotalURx(int viewIndex) {
			return this.mivolorViewer1.GetTotalURx(viewIndex);
		}
		
		public double GetTotalURy(int viewIndex) {
			return this.mivolorViewer1.GetTotalURy(viewIndex);
		}
		
		public double GetTotalLLx(int viewIndex) {
			return this.mivolorViewer1.GetTotalLLx(viewIndex);
		}
		
		public double GetTotalLLy(int viewIndex) {
			return this.mivolorViewer1.GetTotalLLy(viewIndex);
		}
		
		public double GetTotalLRx(int viewIndex) {
			return this.mivolorViewer1.GetTotalLRx(viewIndex);
		}
		
		public double GetTotalLRy(int viewIndex) {
			return this.mivolorViewer1.GetTotalLRy(viewIndex);
		}
		
		/// <summary>
		/// Asks the control directly, unlike the center and selection getters, which return stored
		/// event values.
		/// </summary>
		public bool IsActive(int viewIndex) {
			return this.mivolorViewer1.IsViewActive(viewIndex);
		}
		
		public bool IsCenterMapAtView() {
			return this.mivolorViewer1.CenterMapAtView;
		}
		
		public bool IsCenterViewAtMap() {
			return this.mivolorViewer1.CenterViewAtMap;
		}
		
		public bool IsMainView(int viewIndex) {
			return this.mivolorViewer1.IsViewMain(viewIndex);
		}
		
		/// <summary>
		/// Returns the value stored by the last main-view ExtentChanged event, not a fresh query.
		/// If the main view moves to another index, the value stays as it was until that view
		/// reports an extent change.
		/// </summary>
		public double GetMainViewCenterX() {
			return this.centerx;
		}
		
		public double GetMainViewCenterY() {
			return this.centery;
		}
		
		public double GetLastSelectedX() {
			return this.lastselectedx;
		}
		
		public double GetLastSelectedY() {
			return this.lastselectedy;
		}
		
		/// <summary>
		/// Uses a 1-based index, so viewIndex 1 reads obliquename[0]. An index of 0 or above 6
		/// throws.
		/// </summary>
		public string GetObliqueName(int viewIndex) {
			return this.obliquename[viewIndex - 1];
		}
		
		public string GetLayout() {
			return this.layout;
		}
		
		public void SetProductNameAndVersion(string productname, string productversion) {
			this.mivolorViewer1.SetProductNameAndVersion(productname, productversion);
		}
		
		public string GetViewType(int viewIndex) {
			return this.mivolorViewer1.GetViewType(viewIndex);
		}
		
		public void AddTableInfo(string tableinfo) {
			this.mivolorViewer1.AddTableInfo(tableinfo);
		}
		
		public void RemoveAllTableInfo() {
			this.mivolorViewer1.RemoveAllTableInfo();
		}
		
		public void AddVectorLayer(string layername, int viewIndex, bool activeViews, bool autoTransformFeatures, bool useDTM) {
			this.mivolorViewer1.AddVectorLayer(layername, viewIndex, activeViews, autoTransformFeatures, useDTM);
		}
		
		public void RemoveAllLayers(int viewIndex, bool activeViews) {
			this.mivolorViewer1.RemoveAllLayers(viewIndex, activeViews);
		}
		
		public void RemoveLayers(int viewIndex, bool activeViews, bool exceptMeasurements, bool exceptTileLayers) {
			this.mivolorViewer1.RemoveLayers(viewIndex, activeViews, exceptMeasurements, exceptTileLayers);
		}
		
		public void RemoveAllFeatures(string layername, int viewIndex, bool activeViews) {
			this.mivolorViewer1.RemoveAllFeatures(layername, viewIndex, activeViews);
		}
		
		public void DrawLayer(string name, int viewIndex, bool activeViews) {
			this.mivolorViewer1.DrawLayer(name, viewIndex, activeViews);
		}
		
		public void RepaintViewer(int viewIndex) {
			this.mivolorViewer1.RepaintViewer(viewIndex);
		}
		
		/// <summary>
		/// The form keeps no vertex state. The vertex and shape methods all forward straight to the
		/// control, so any rule about calling order is enforced there.
		/// </summary>
		public void StartAddingVertexes() {
			this.mivolorViewer1.StartAddingVertexes();
		}
		
		public void AddVertex(double x, double y) {
			this.mivolorViewer1.AddVertex(x, y);
		}
		
		public void AddPointsFromVertexes(string layername, int viewIndex, bool activeViews, bool useLayerStyle) {
			this.mivolorViewer1.AddPointsFromVertexes(layername, viewIndex, activeViews, useLayerStyle);
		}
		
		public void AddPolylineFromVertexes(string layername, int viewIndex, bool activeViews, bool useLayerStyle) {
			this.mivolorViewer1.AddPolylineFromVertexes(layername, viewIndex, activeViews, useLayerStyle);
		}
		
		public void AddExteriorRingFromVertexes(int viewIndex) {
			this.mivolorViewer1.AddExteriorRingFromVertexes(viewIndex);
		}
		
		public void EndPolygon(string layername, int viewIndex, bool activeViews, bool useLayerStyle) {
			this.mivolorViewer1.EndPolygon(layername, viewIndex, activeViews, useLayerStyle);
		}
		
		public void ClearBrushesInLayerStyle(string layername, int viewIndex, bool activeViews) {
			this.mivolorViewer1.ClearBrushesInLayerStyle(layername, viewIndex, activeViews);
		}
		
		public void ClearPensInLayerStyle(string layername, int viewIndex, bool activeViews) {
			this.mivolorViewer1.ClearPensInLayerStyle(layername, viewIndex, activeViews);
		}
		
		public void ClearSymbolsInLayerStyle(string layername, int viewIndex, bool activeViews) {
			this.mivolorViewer1.ClearSymbolsInLayerStyle(layername, viewIndex, activeViews);
		}
		
		public void AddSimpleSymbolInLayerStyle(string layername, int viewIndex, bool activeViews, string type, int r, int g, int b, int a, int width, int height, int offsetX, int offsetY, int rotation, int scale) {
			this.mivolorViewer1.AddSimpleSymbolInLayerStyle(layername, viewIndex, activeViews, type, r, g, b, a, width, height, offsetX, offsetY, rotation, scale);
		}
		
		public void AddPenInLayerStyle(string layername, int viewIndex, bool activeViews, int r, int g, int b, int a, string dashCap, int dashOffset, string dashStyle, string startCap, string endCap, string lineJoin, int width) {
			this.mivolorViewer1.AddPenInLayerStyle(layername, viewIndex, activeViews, r, g, b, a, dashCap, dashOffset, dashStyle, startCap, endCap, lineJoin, width);
		}
		
		public void AddSolidBrushInLayerStyle(string layername, int viewIndex, bool activeViews, int r, int g, int b, int a) {
			this.mivolorViewer1.AddSolidBrushInLayerStyle(layername, viewIndex, activeViews, r, g, b, a);
		}
		
		public void AddHatchBrushInLayerStyle(string layername, int viewIndex, bool activeViews, string type, int backRed, int backGreen, int backBlue, int backAlpha, int foreRed, int foreGreen, int foreBlue, int foreAlpha) {
			this.mivolorViewer1.AddHatchBrushInLayerStyle(layername, viewIndex, activeViews, type, backRed, backGreen, backBlue, backAlpha, foreRed, foreGreen, foreBlue, foreAlpha);
		}
		
		public void TransformFeatures(string layername, int viewIndex, bool activeViews) {
			this.mivolorViewer1.TransformFeatures(layername, viewIndex, activeViews);
		}
		
		public void RedrawViewer(int viewIndex) {
			this.mivolorViewer1.RedrawViewer(viewIndex);
		}
		
		/// <summary>
		/// Unlike the layer-style methods, these take no layer or view arguments and forward only
		/// the style values.
		/// </summary>
		public void ClearBrushesInFeatureStyle() {
			this.mivolorViewer1.ClearBrushesInFeatureStyle();
		}
		
		public void ClearPensInFeatureStyle() {
			this.mivolorViewer1.ClearPensInFeatureStyle();
		}
		
		public void ClearSymbolsInFeatureStyle() {
			this.mivolorViewer1.ClearSymbolsInFeatureStyle();
		}
		
		public void AddSimpleSymbolInFeatureStyle(string type, int r, int g, int b, int a, int width, int height, int offsetX, int offsetY, int rotation, int scale) {
			this.mivolorViewer1.AddSimpleSymbolInFeatureStyle(type, r, g, b, a, width, height, offsetX, offsetY, rotation, scale);
		}
		
		public void AddPenInFeatureStyle(int r, int g, int b, int a, string dashCap, int dashOffset, string dashStyle, string startCap, string endCap, string lineJoin, int width) {
			this.mivolorViewer1.AddPenInFeatureStyle(r, g, b, a, dashCap, dashOffset, dashStyle, startCap, endCap, lineJoin, width);
		}
		
		public void AddSolidBrushInFeatureStyle(int r, int g, int b, int a) {
			this.mivolorViewer1.AddSolidBrushInFeatureStyle(r, g, b, a);
		}
		
		public void AddHatchBrushInFeatureStyle(string type, int backRed, int backGreen, int backBlue, int backAlpha, int foreRed, int foreGreen, int foreBlue, int foreAlpha) {
			this.mivolorViewer1.AddHatchBrushInFeatureStyle(type, backRed, backGreen, backBlue, backAlpha, foreRed, foreGreen, foreBlue, foreAlpha);
		}
		
		/// <summary>
		/// Works on view indexes 1 to 5 and only on views the control reports as active.
		/// </summary>
		public void RemoveAllLayersExceptMeasurements() {
			for (int i = 1; i <= 5; i++) {
				if (this.mivolorViewer1.IsViewActive(i)) {
					// Walks layer positions from last to first, so removing one layer never shifts
					// the positions still to visit. With layers [A, Measurements, B]: j=2 removes
					// B, j=1 keeps Measurements and j=0 removes A.
					for (int j = this.mivolorViewer1.GetLayerCount(i) - 1; j >= 0; j--) {
						string layername = this.mivolorViewer1.GetLayerName(j, i);
						// This is an exact, case-sensitive match. A layer called "measurements"
						// would be removed.
						if (layername != "Measurements") {
							this.mivolorViewer1.RemoveLayer(layername, i, true);
						}
					}
				}
			}
		}
		
		public bool IsNearToLastCoord(double x, double y, double distance) {
			return this.mivolorViewer1.IsNearToLastCoord(x, y, distance);
		}
		
		public bool ShowVisibleExtents() {
			return this.mivolorViewer1.ShowVisibleExtents;
		}
		
		public bool ShowTotalExtents() {
			return this.mivolorViewer1.ShowTotalExtents;
		}
		
		public bool Overlays() {
			return this.overlay;
		}
		
		public string GetCurrentTableName() {
			return this.currentTablename;
		}
		
		public string GetCurrentFieldName() {
			return this.currentFieldname;
		}
		
		public double GetLastMeasure() {
			return this.lastMeasure;
		}
		
		/// <summary>
		/// Reads the flag and clears it in one step. After one extent change, two calls in a row
		/// return true and then false. Several changes between polls show up as a single true.
		/// </summary>
		public bool GetExtentChanged(int viewIndex) {
			if (this.extentchanged[viewIndex - 1]) {
				this.extentchanged[viewIndex - 1] = false;
				return true;
			}
			return false;
		}
		
		/// <summary>
		/// Cancelling the close and hiding the window keeps the form and its stored values alive,
		/// so the host can show it again. A user close therefore never disposes it.
		/// </summary>
		private void ViewerForm_FormClosing(object sender, FormClosingEventArgs e) {
			e.Cancel = true;
			this.Hide();
		}
		
		/// <summary>
		/// If the control's save button is unchecked, the measurement is dropped and the earlier
		/// stored values stay unchanged.
		/// </summary>
		private void mivolorViewer1_Measured(double measure, string tablename, string fieldname) {
			if (!this.mivolorViewer1.SaveButtonChecked) {
				return;
			}
			currentTablename = tablename;
			currentFieldname = fieldname;
			lastMeasure = measure;
		}
		
		private void mivolorViewer1_SelectedPointChanged(double x, double y) {
			lastselectedx = x;
			lastselectedy = y;
		}
		
		private void mivolorViewer1_LayoutChanged(string layout) {
			this.layout = layout;
		}
		
		/// <summary>
		/// Only the id is stored. The size and corner arguments are not used. ViewIndex is 1-based.
		/// </summary>
		private void mivolorViewer1_ObliqueLoaded(string id, int width, int height, double ulx, double uly, double urx, double ury, double llx, double lly, double lrx, double lry, int ViewIndex) {
			this.obliquename[ViewIndex - 1] = id;
		}
		
		private void mivolorViewer1_ModeChanged(string mode, int ViewIndex) {
		}
		
		private void mivolorViewer1_OverlaysPermissionChanged(bool accept) {
			this.overlay = accept;
		}
		
		/// <summary>
		/// The flag is set for every view that changes, but the center is stored only when the
		/// event comes from the main view. It uses the separate x and y arguments, not the corners.
		/// </summary>
		private void mivolorViewer1_ExtentChanged(double ULx, double ULy, double URx, double URy, double LRx, double LRy, double LLx, double LLy, double x, double y, int ViewIndex) {
			this.extentchanged[ViewIndex - 1] = true;
			if (this.mivolorViewer1.IsViewMain(ViewIndex)) {
				this.centerx = x;
				this.centery = y;
			}
		}
		
		private void mivolorViewer1_ReloadOverlaysClicked() {
		}
		
		/// <summary>
		/// Gives the form focus when the pointer enters it.
		/// </summary>
		private void ViewerForm_MouseEnter(object sender, EventArgs e) {
			this.Focus();
		}
		
		/// <summary>
		/// The control fills the client area, so the pointer usually enters the control rather than
		/// the form itself. This handler does the same focusing.
		/// </summary>
		private void mivolorViewer1_MouseEnter(object sender, EventArgs e) {
			this.Focus();
		}
		
		/// <summary>
		/// Only creates the map control; the constructor sets its layout and events afterwards. It
		/// also sets the window icon from resources and connects the close handler that hides the
		/// form.
		/// </summary>
		private void InitializeComponent() {
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ViewerForm));
			this.mivolorViewer1 = new Controls.Ext.MultiMapFrame();
			this.SuspendLayout();
			this.AutoScaleDimensions = new SizeF(6.0F, 13.0F);
			this.AutoScaleMode = AutoScaleMode.Font;
			this.ClientSize = new Size(518, 478);
			this.Icon = ((Icon)(resources.GetObject("$this.Icon")));
			this.Name = "ViewerForm";
			this.Text = "FentafenMIVOLOR Viewer 4.0.0";
			this.MouseEnter += new EventHandler(this.ViewerForm_MouseEnter);
			this.FormClosing += new FormClosingEventHandler(this.ViewerForm_FormClosing);
			this.ResumeLayout(false);
			
		}
		
		/// <summary>
		/// Disposes the components container if there is one, then lets the base form dispose its
		/// child controls, including the map frame.
		/// </summary>
		protected override void Dispose(bool disposing) {
			if (disposing && (components != null)) {
				components.Dispose();
			}
			base.Dispose(disposing);
		}
	}
}
