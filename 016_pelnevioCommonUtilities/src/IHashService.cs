/*
 * Declares hashing a secure string with a salt, and applying a pepper to a hash.
 */
using System;
using System.Security;

namespace pelnevio.Common.Utilities
{
	public interface IHashService
	{
		string GetHash(SecureString source, Guid salt);
		string ApplyPepper(string sourceHash, Guid pepper);
	}
}
