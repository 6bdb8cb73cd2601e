namespace Fentafen.Mivolor.Layers.Vector.WFS
{
}
