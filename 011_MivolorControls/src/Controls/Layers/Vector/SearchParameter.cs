/*
 * Pairs a Parameter with its index in a reader.
 */
using Mivolor.Controls.Vector;

namespace Mivolor.Controls.Controls.Layers.Vector
{
    class SearchParameter
    {
        public Parameter Parameter { get; set; }
        public int indexInReader { get; set; }

        public SearchParameter(Parameter param, int index)
        {
            this.Parameter = param;
            this.indexInReader = index;
        }
    }
}
