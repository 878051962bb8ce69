/*
 * Event data carrying the outcome of a password change as one PasswordChangedResults value, which
 * is OldPasswordWrong, the first member, until Result is set.
 */
using System;


namespace pelnevio.Common.Utilities
{
    public class PasswordChangedEventArgs : EventArgs
    {
        private PasswordChangedResults _Result;

        public enum PasswordChangedResults
        {
            OldPasswordWrong,
            NewPasswordTooWeak,
            PasswordsDontMatch,
            UserCanceled,
            PasswordChanged,
            PasswordPwned
        }
        public PasswordChangedResults Result
        {
            get
            {
                return _Result;
            }

            set
            {
                _Result = value;
            }
        }
    }
}
