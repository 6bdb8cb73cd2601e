/*
 * Exception for errors reported by an OGC WFS server, including a constructor that turns a service
 * exception report into a message and data entries.
 */
using System;
using System.Runtime.Serialization;

namespace Mivolor.Controls.Controls.Layers.WFS.Exceptions
{
	public class WfsServerException : Exception
	{
		public WfsServerException() { }

		public WfsServerException(string message) : base(message) { }

		protected WfsServerException(SerializationInfo info, StreamingContext context) : base(info, context) { }

		public WfsServerException(string message, Exception inner) : base(message, inner) { }

		/// <summary>
		/// The message uses only the first service exception, so the report must hold at least one;
		/// every entry is stored in Data, keyed by its index.
		/// </summary>
		public WfsServerException(ServiceExceptionReport report)
			: base("OGC Server - " + report.ServiceExceptions[0]) 
		{
			for (int i = 0; i < report.ServiceExceptions.Count; i++)
			{
				Data.Add(i, report.ServiceExceptions[i]);
			}
		}
	}
}
