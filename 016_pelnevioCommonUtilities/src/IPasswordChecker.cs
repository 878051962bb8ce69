/*
 * Declares making and matching hashes, and exposes the IHashService in use.
 */
namespace pelnevio.Common.Utilities
{
	public interface IPasswordChecker
	{
		string MakeHash(string saltedHash);
		int Match(string savedHash, string saltedHash);

		IHashService Hasher { get; }
	}
}
