/*
 * Tells whether a degree value is a longitude or a latitude.
 */
namespace GaldaTix.Internal
{
	public enum DegreesType
	{
		Longitude,
		Latitude
	}
}
