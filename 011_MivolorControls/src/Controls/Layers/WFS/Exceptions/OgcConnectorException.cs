/*
 * Defines the exception type for WFS connector errors, with the standard Exception constructor
 * overloads, each passing its arguments straight to the base class.
 */
using System;
using System.Runtime.Serialization;

namespace Mivolor.Controls.Controls.Layers.WFS.Exceptions
{
    /// <summary>
    /// OgcConnectorException
    /// </summary>
    public class OgcConnectorException : Exception
    {
        public OgcConnectorException() : base()
        {
        }

        public OgcConnectorException(string s) : base(s)
        {
        }

        /// <summary>
        /// Serialization constructor, used when an instance is deserialized.
        /// </summary>
        protected OgcConnectorException(System.Runtime.Serialization.SerializationInfo si, System.Runtime.Serialization.StreamingContext sc)
            : base(si, sc)
        {
        }

        public OgcConnectorException(string s, Exception e)
            : base(s, e)
        {
        }

    }
}
