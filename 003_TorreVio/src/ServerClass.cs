/*
 * Server edition categories; Unknown is 0, so an unset value reads as Unknown.
 */
namespace TorreVio
{
	public enum ServerClass
	{
		Unknown = 0,
		Enterprise = 1,
		Standard = 2,
		Oem1 = 3,
		Core = 4,
		Oem2 = 5
	};
}
