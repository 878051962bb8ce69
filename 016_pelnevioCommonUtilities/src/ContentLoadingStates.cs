/*
 * Names eight states for loading content, from Loading through Refreshing.
 */
namespace pelnevio.Common.Utilities
{
	public enum ContentLoadingStates
	{
		Loading,
		Delayed,
		Faulty,
		Empty,
		Ready,
		Idle,
		Prepared,
		Refreshing
	}
}
