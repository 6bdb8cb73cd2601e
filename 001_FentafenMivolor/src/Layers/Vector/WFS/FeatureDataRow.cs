/*
 * Extends DataRow with a Geometry held in an ordinary field rather than in a column, and adds an
 * event-args type that pairs such a row with the DataRowAction applied to it. Because the geometry
 * is not a column value, assigning it does not change the row's RowState or item array.
 */
using System;
using System.Data;
using System.Diagnostics;
using System.Xml.Serialization;
using Fentafen.Mivolor.Controls;
using Mivolor.Controls.Geometries;

namespace Fentafen.Mivolor.Layers.Vector.WFS
{
    [Serializable()]
    [DebuggerStepThrough()]
    public class FeatureDataRow : DataRow
    {

        private Geometry _Geometry;

        /// <summary>
        /// Internal, so rows can only be built inside this assembly by code that holds the
        /// DataRowBuilder a DataTable supplies.
        /// </summary>
        internal FeatureDataRow(DataRowBuilder rb) : base(rb)
        {

        }

        public Geometry Geometry
        {
            get
            {
                return this._Geometry;
            }

            set
            {
                this._Geometry = value;
            }
        }

        /// <summary>
        /// Only a null reference counts as null here; an empty geometry object returns false.
        /// </summary>
        public bool IsFeatureGeometryNull()
        {
            return (this.Geometry == null);
        }

        public void SetFeatureGeometryNull()
        {
            this.Geometry = null;
        }
    }
    /// <summary>
    /// Both values are fixed in the constructor and exposed read-only.
    /// </summary>
    [DebuggerStepThrough()]
    public class FeatureDataRowChangeEventArgs : EventArgs
    {

        private FeatureDataRow eventRow;

        private DataRowAction eventAction;

        public FeatureDataRowChangeEventArgs(FeatureDataRow row, DataRowAction action)
        {
            this.eventRow = row;
            this.eventAction = action;
        }

        public FeatureDataRow Row
        {
            get
            {
                return this.eventRow;
            }
        }

        public DataRowAction Action
        {
            get
            {
                return this.eventAction;
            }
        }
    }
}
