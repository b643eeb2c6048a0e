/*
 * Exception type that adds nothing to Exception. Each of its four constructors passes its message,
 * inner exception or serialization data straight to the base.
 */
using System;
using System.Runtime.Serialization;

namespace GaldaTix.Controls.MapView
{
	public class MapSourceDontCanTransformException : Exception
	{
		public MapSourceDontCanTransformException()
		{
		}

		public MapSourceDontCanTransformException(String message) : base(message)
		{
		}

		public MapSourceDontCanTransformException(SerializationInfo info, StreamingContext context) : base(info, context)
		{
		}

		public MapSourceDontCanTransformException(String message, Exception innerException)
			: base(message, innerException)
		{
		}
	}
}
