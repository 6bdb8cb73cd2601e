/*
 * Names a serializable List of FeatureDataTable, adding no members beyond those of List<T>.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using Fentafen.Mivolor.Controls;
using Fentafen.Mivolor.Geometries;

namespace Fentafen.Mivolor.Layers.Vector.WFS
{
    [Serializable()]
    public class FeatureTableCollection : List<FeatureDataTable>
    {
    }
}
