/*
 * Declares password handling: setting a new password against the old one, overriding it, matching
 * a password or a salted hash, scoring a candidate, and exposing score details as a DataTable.
 * Each matching or setting call takes an IPasswordChecker, and a PasswordChanged event is
 * declared.
 */
using System;
using System.Data;
using System.Security;

namespace pelnevio.Common.Utilities
{
	public interface IPasswordHandler
	{
		bool SetNewPassword(SecureString oldPassword, SecureString newPassword, IPasswordChecker encrypter);
		PasswordMatchResults MatchPassword(SecureString tryPassword, IPasswordChecker encrypter);

		Guid OverridePassword(SecureString newPassword, IPasswordChecker encrypter);

        DataTable ScoreDetails { get; } 

		PasswordMatchResults MatchHash(string saltedHash, IPasswordChecker encrypter);

		int PasswordScore(SecureString newPassword);

	    delegate void PasswordChangedEventHandler(object sender, PasswordChangedEventArgs arg);
		event PasswordChangedEventHandler PasswordChanged; 
	}
}
