namespace Fentafen.Mivolor
{
    class DataInformationAttributesReceiver : CALTALOR.BAttributesReceiver
    {
        private string _copyright;
        private string _minDate;
        private string _maxDate;

        public string Copyright { get { return _copyright; } }
        public string MinDate { get { return _minDate; } }
        public string MaxDate { get { return _maxDate; } }

        /// <summary>
        /// Boolean, byte, double and integer attributes are accepted and discarded.
        /// </summary>
        public override void SetAttribute(string varname, bool[] value)
        {
        }

        public override void SetAttribute(string varname, byte[] value)
        {
        }

        public override void SetAttribute(string varname, double[] value)
        {
        }

        public override void SetAttribute(string varname, int[] value)
        {
        }

        /// <summary>
        /// Later matching calls overwrite earlier values; unknown names or wrong lengths change
        /// nothing.
        /// </summary>
        public override void SetAttribute(string varname, string[] value)
        {
            switch (varname)
            {
                case "copyright":
                    if (value.Length == 1) _copyright = value[0];
                    break;
                // Needs exactly two values, first kept as MinDate, second as MaxDate; three values
                // leave both unchanged.
                case "dates-range":
                    if (value.Length == 2)
                    {
                        _minDate = value[0];
                        _maxDate = value[1];
                    }
                    break;
            }
        }

        public void Dispose()
        {
        }

        /// <summary>
        /// Forwards to Dispose, whose body is empty.
        /// </summary>
        ~DataInformationAttributesReceiver()
        {
            Dispose();
        }
    }
}
