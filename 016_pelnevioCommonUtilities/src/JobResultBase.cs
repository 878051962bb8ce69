/*
 * Holds the outcome of a job identified by an ID: either a failure carrying exception text or a
 * success carrying a result. The constructor used sets IsSuccess, and nothing can change the
 * values afterwards.
 */
using System;

namespace pelnevio.Common.Utilities
{
    public class JobResultBase<T>
    {
        private string _ID;
        private string _Exception;
        private bool _IsSuccess;
        private T _Result;

        public JobResultBase(string iD, Exception exception)
        {
            this._ID = iD;
            // Stores the exception's ToString text, which includes its message and stack trace.
            // The exception must not be null.
            this._Exception = exception.ToString();
            this._IsSuccess = false;
        }

        /// <summary>
        /// On this success path Exception stays null. On the failure path Result keeps the default
        /// value of T.
        /// </summary>
        public JobResultBase(string iD, T result)
        {
            this._ID = iD;
            this._Result = result;
            this._IsSuccess = true;
        }

        public string ID
        {
            get
            {
                return this._ID;
            }
        }

        public string Exception
        {
            get
            {
                return this._Exception;
            }
        }

        public bool IsSuccess
        {
            get
            {
                return this._IsSuccess;
            }
        }

        public T Result
        {
            get
            {
                return this._Result;
            }
        }


    }
}
