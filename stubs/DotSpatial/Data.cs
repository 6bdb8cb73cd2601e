// Stand-in for DotSpatial.Data's AttributeTable: a shapefile's .dbf records read through the
// OSGeo.OGR stub into a DataTable.
using System;
using System.Data;
using System.IO;
using OSGeo.OGR;

namespace DotSpatial.Data
{
    /// <summary>The attribute records of a shapefile, one row per record in file order.</summary>
    public class AttributeTable
    {
        private readonly DataTable table = new DataTable();

        /// <summary>Reads the .dbf beside fileName (the .shp or the .dbf itself).</summary>
        public AttributeTable(string fileName)
        {
            string dbf = Path.ChangeExtension(fileName, ".dbf");
            Ogr.RegisterAll();
            DataSource ds = Ogr.Open(dbf, 0);
            if (ds == null)
                throw new FileNotFoundException("Cannot read the attribute table", dbf);
            try
            {
                Layer layer = ds.GetLayerByIndex(0);
                FeatureDefn defn = layer.GetLayerDefn();
                var types = new FieldType[defn.GetFieldCount()];
                for (int i = 0; i < types.Length; i++)
                {
                    FieldDefn field = defn.GetFieldDefn(i);
                    types[i] = field.GetFieldType();
                    // Only integer and real fields get typed columns here, so date and logical
                    // fields come back as text, while DotSpatial's table gives DateTime and bool
                    // columns for them.
                    Type type = types[i] == FieldType.OFTInteger ? typeof(int) : types[i] == FieldType.OFTReal ? typeof(double) : typeof(string);
                    table.Columns.Add(field.GetNameRef(), type);
                }
                layer.ResetReading();
                Feature feature;
                while ((feature = layer.GetNextFeature()) != null)
                {
                    DataRow row = table.NewRow();
                    for (int i = 0; i < types.Length; i++)
                    {
                        if (types[i] == FieldType.OFTInteger)
                            row[i] = feature.GetFieldAsInteger(i);
                        else if (types[i] == FieldType.OFTReal)
                            row[i] = feature.GetFieldAsDouble(i);
                        else
                            row[i] = feature.GetFieldAsString(i);
                    }
                    table.Rows.Add(row);
                    feature.Dispose();
                }
            }
            finally
            {
                ds.Dispose();
            }
        }

        public DataTable Table
        {
            get { return table; }
        }
    }
}
