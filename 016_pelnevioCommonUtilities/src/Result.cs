/*
 * Result<T> wraps an outcome as a value, as empty, or as a fault, which is empty and carries an
 * exception. The non-generic Result base adds a factory and a lenient truth test. Callers build
 * instances only through the static factories and Empty, and Cast and the implicit conversion both
 * read the stored Value.
 */
using System;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic.CompilerServices;

namespace pelnevio.Common.Utilities
{
    public class Result<T> : Result
    {
        public readonly T Value;
        public readonly bool IsEmpty = false;
        public readonly Exception Exception = null;
        /// <summary>
        /// One shared empty instance per closed type T, returned by Empty.
        /// </summary>
        private static Result<T> _Empty = new Result<T>();

        protected Result(Exception exception)
        {

            IsEmpty = true;
            Exception = exception;
        }
        protected Result(T result)
        {
            IsEmpty = false;
            Exception = null;
            Value = result;
            IsEmpty = false;
        }
        protected Result()
        {
            IsEmpty = true;
        }

        public static Result<T> FromValue(T resultValue)
        {
            return new Result<T>(resultValue);
        }
        public static Result<T> Faulty(Exception ex)
        {
            return new Result<T>(ex);
        }
        public static Result<T> Faulty(string message)
        {
            return new Result<T>(new Exception(message));
        }
        public static Result<T> Empty
        {
            get { return _Empty; }
        }

        /// <summary>
        /// An empty or faulty source gives Result&lt;TNew&gt;.Empty, so any stored exception is not
        /// carried over. A value that fails conversion through the Visual Basic runtime gives a
        /// faulty result holding that exception.
        /// </summary>
        public Result<TNew> Cast<TNew>()
        {
            try
            {
                if (IsEmpty) return Result<TNew>.Empty;
                else return Result<TNew>.FromValue(Conversions.ToGenericParameter<TNew>(Value));
            }
            catch (Exception e)
            {
                return new Result<TNew>(e);
            }
        }

        /// <summary>
        /// The checks run in order error, then empty, then value, so a fault shows as "#Error"
        /// followed by its message and never as "#Empty".
        /// </summary>
        public override string ToString()
        {
            if (Exception != null)
            {
                return "#Error " + Exception.Message;
            }

            if (IsEmpty)
            {
                return "#Empty";
            }

            return Value.ToString();
        }

        /// <summary>
        /// Empty and faulty results convert to default(T), so Result&lt;int&gt;.Empty becomes 0.
        /// </summary>
        public static implicit operator T(Result<T> v)
        {
            return v.Value;
        }
    }

    public class Result
    {
        public Result() { }
        /// <summary>
        /// Null gives false. Only a Result&lt;object&gt; is unwrapped, and its null Value gives
        /// false. Anything else goes to the Visual Basic ToBoolean conversion directly. Any
        /// exception thrown during conversion also yields false.
        /// </summary>
        public static bool IsTrue(Object source)
        {
            try
            {
                if (source == null) return false;
                if (source is Result<object>)
                {
                    Result<object> ocasSource = (Result<object>)source;
                    if (ocasSource.Value == null) return false;
                    return Conversions.ToBoolean(ocasSource.Value);
                }
                return Conversions.ToBoolean(source);
            }
            catch (Exception e)
            {
                return false;
            }
        }

        public static Result<T> FromValue<T>(T resultValue)
        {
            return Result<T>.FromValue(resultValue);
        }
    }

}
