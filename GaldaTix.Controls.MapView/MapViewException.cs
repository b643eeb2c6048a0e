/*
 * Serializable exception that only forwards message, inner exception or serialization data to
 * Exception; the deserialization constructor is protected for derived types.
 */
using System;
using System.Runtime.Serialization;

namespace GaldaTix.Controls.MapView
{
	[Serializable]
	public class MapViewException : Exception
	{
		public MapViewException()
		{
		}

		public MapViewException(String message)
			: base(message)
		{
		}

		protected MapViewException(SerializationInfo info, StreamingContext context)
			: base(info, context)
		{
		}

		public MapViewException(String message, Exception innerException)
			: base(message, innerException)
		{
		}
	}
}
