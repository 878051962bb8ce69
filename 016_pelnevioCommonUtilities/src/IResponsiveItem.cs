/*
 * Exposes a settable ItemSize taken from the ItemSizes values.
 */
namespace pelnevio.Common.Utilities
{
	public interface IResponsiveItem
	{
		ItemSizes ItemSize { get; set; }
	}
}
