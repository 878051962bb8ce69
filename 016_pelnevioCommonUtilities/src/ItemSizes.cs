/*
 * Lists item size options; Undefined comes first and so is the default value.
 */
namespace pelnevio.Common.Utilities
{
	public enum ItemSizes
	{
		Undefined,
		NormalSize,
		HalfSize,
		DoubleSize,
		FullSize
	}
}
