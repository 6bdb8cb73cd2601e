/*
 * Stores the Map given to its constructor and defines nothing else.
 */
using System.Windows.Forms;

namespace Mivolor.Controls
{
    public class LoadRatioCalculator
    {

        private Map _map;


        public LoadRatioCalculator(Map map)
        {
            _map = map;
        }
    }
}
