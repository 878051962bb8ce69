/*
 * Exposes a settable string that holds the list of groups.
 */
namespace pelnevio.Common.Utilities
{
	public interface IGroupMember
	{
		string GroupsList { get; set; }
	}
}
