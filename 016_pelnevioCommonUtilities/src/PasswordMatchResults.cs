/*
 * Names the outcomes of a password match; Wrong comes first and so is the default value.
 */
namespace pelnevio.Common.Utilities
{
	public enum PasswordMatchResults
	{
		Wrong,
		Outdated,
		Expired,
		Correct,
		UnknownUser
	}
}
