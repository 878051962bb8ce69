/*
 * Exposes a settable collection of selected date ranges as DateRanges.
 */
namespace pelnevio.Common.Utilities
{
	public interface IDateSelectionTarget
	{
		DateRanges Selections { get; set; }
	}
}
