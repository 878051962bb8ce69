/*
 * Wraps an arbitrary object so it can be compared, tested and used in arithmetic against ints,
 * doubles, strings and other wrappers. Each operation first converts the wrapped value to the type
 * it needs through ConvertTo. ConvertTo prefers an ICompareConvertible implementation and
 * otherwise falls back to Visual Basic runtime conversion, so a wrapped "42" can compare against
 * the int 42. Comparison operators call the typed CompareTo overloads, which all lead to
 * _CompareTo, and membership tests go through _Contains. A wrapper built without a value
 * short-circuits comparisons and membership tests.
 */
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace pelnevio.Common.Utilities
{
    public class ComparableValueWrapper : IComparable<int>, IComparable<double>, IComparable<string>
    {
        /// <summary>
        /// True only for wrappers made by the parameterless constructor; the other constructor
        /// accepts null without setting it.
        /// </summary>
        bool _NoValue;
        object _Value;

        public ComparableValueWrapper(object value)
        {
            _NoValue = false;
            _Value = value;
        }

        /// <summary>
        /// The first assignment is overwritten, so the instance ends with _NoValue true and _Value
        /// null.
        /// </summary>
        public ComparableValueWrapper()
        {
            _NoValue = false;
            _NoValue = true;
        }

        /// <summary>
        /// Static, so the same conversion rules apply to values outside a wrapper; conversion
        /// failures are not caught and propagate to the caller.
        /// </summary>
        public static T ConvertTo<T>(object v)
        {
            if (v is ICompareConvertible<T>)
                return ((ICompareConvertible<T>)v).ConvertTo();
            else
                return Conversions.ToGenericParameter<T>(v);
        }


        /// <summary>
        /// Virtual hook: a subclass that overrides it changes conversion for every accessor,
        /// operator and comparison here except AsDate.
        /// </summary>
        protected virtual T _ConvertTo<T>()
        {
            return ConvertTo<T>(_Value);
        }

        /// <summary>
        /// Returns 0 for an empty wrapper, so ==, &lt;= and &gt;= hold and IsBetween succeeds for
        /// any bounds. Otherwise the wrapped value is the left operand: with 5 wrapped,
        /// CompareTo(7) is negative, so wrapper &lt; 7 is true.
        /// </summary>
        protected virtual int _CompareTo<T>(T other) where T : IComparable<T>
        {
            if (_NoValue)
                return 0;
            T localOther = this._ConvertTo<T>();
            return localOther.CompareTo(other);
        }

        /// <summary>
        /// Each element is converted to T before the equality test, so a list holding the strings
        /// "1" and "2" contains the int 2. A conversion to IEnumerable that yields null gives
        /// false.
        /// </summary>
        protected virtual bool _Contains<T>(T item) where T : IEquatable<T>
        {
            if (_NoValue || _Value == null) return false;

            System.Collections.IEnumerable e = _ConvertTo<System.Collections.IEnumerable>();




            if (e == null)
                return false;
            else
                return e.Cast<object>().Select(S => ConvertTo<T>(S)).Contains(item);
        }

        public string AsString()
        {
            return this._ConvertTo<string>();
        }

        public double AsDouble()
        {
            return this._ConvertTo<double>();
        }

        public int AsInteger()
        {
            return this._ConvertTo<int>();
        }

        /// <summary>
        /// Bypasses _ConvertTo and ICompareConvertible; a null value and any conversion failure
        /// both return DateTime.MinValue instead of throwing.
        /// </summary>
        public DateTime AsDate()
        {
            try
            {
                if (_Value != null)
                    return Conversions.ToDate(_Value);
                else
                    return DateTime.MinValue;


            }
            catch (Exception ex)
            {
                
                return DateTime.MinValue;
            }
        }

        public int Count()
        {
            System.Collections.IEnumerable e = this._ConvertTo<System.Collections.IEnumerable>();
            return e == null ? 0 : e.Cast<object>().Count();
        }

        public bool Contains(int item)
        {
            return _Contains(item);
        }

        public bool Contains(double item)
        {
            return _Contains(item);
        }

        public bool Contains(string item)
        {
            return _Contains(item);
        }

        #region operators

        #region integer
        public static bool operator <=(ComparableValueWrapper x, int y)
        {
            return x.CompareTo(y) <= 0;
        }
        public static bool operator >=(ComparableValueWrapper x, int y)
        {
            return x.CompareTo(y) >= 0;
        }
        public static bool operator <(ComparableValueWrapper x, int y)
        {
            return x.CompareTo(y) < 0;
        }
        public static bool operator >(ComparableValueWrapper x, int y)
        {
            return x.CompareTo(y) > 0;
        }
        public static bool operator ==(ComparableValueWrapper x, int y)
        {
            return x.CompareTo(y) == 0;
        }
        public static bool operator !=(ComparableValueWrapper x, int y)
        {
            return x.CompareTo(y) != 0;
        }

        /// <summary>
        /// Checked arithmetic: a result outside the int range, such as a wrapped int.MaxValue plus
        /// 1, throws OverflowException instead of wrapping around.
        /// </summary>
        public static int operator -(ComparableValueWrapper x, int y)
        {

            return checked(x._ConvertTo<int>() - y);
        }



        public static int operator +(ComparableValueWrapper x, int y)
        {

            return checked(x._ConvertTo<int>() + y);
        }


        public static int operator *(ComparableValueWrapper x, int y)
        {

            return checked(x._ConvertTo<int>() * y);
        }

        /// <summary>
        /// The int is cast to double before dividing, so 7 / 2 gives 3.5, and dividing by 0 gives
        /// infinity or NaN rather than throwing.
        /// </summary>
        public static double operator /(ComparableValueWrapper x, int y)
        {

            return (double)x._ConvertTo<int>() / y;
        }

        /// <summary>
        /// Inclusive on both ends; bounds given high-to-low match nothing except an empty wrapper.
        /// </summary>
        public bool IsBetween(int val1, int val2)
        {
            if (this >= val1 && this <= val2) return true;
            return false;
        }

        public int CompareTo(int other)
        {
            return this._CompareTo<int>(other);
        }
        #endregion

        #region double
        public static bool operator <=(ComparableValueWrapper x, double y)
        {
            return x.CompareTo(y) <= 0;
        }
        public static bool operator >=(ComparableValueWrapper x, double y)
        {
            return x.CompareTo(y) >= 0;
        }
        public static bool operator <(ComparableValueWrapper x, double y)
        {
            return x.CompareTo(y) < 0;
        }
        public static bool operator >(ComparableValueWrapper x, double y)
        {
            return x.CompareTo(y) > 0;
        }
        public static bool operator ==(ComparableValueWrapper x, double y)
        {
            return x.CompareTo(y) == 0;
        }
        public static bool operator !=(ComparableValueWrapper x, double y)
        {
            return x.CompareTo(y) != 0;
        }

        public static double operator -(ComparableValueWrapper x, double y)
        {

            return x._ConvertTo<double>() - y;
        }



        public static double operator +(ComparableValueWrapper x, double y)
        {

            return x._ConvertTo<double>() + y;
        }


        public static double operator *(ComparableValueWrapper x, double y)
        {

            return x._ConvertTo<double>() * y;
        }

        public static double operator /(ComparableValueWrapper x, double y)
        {

            return x._ConvertTo<double>() / y;
        }

        public bool IsBetween(double val1, double val2)
        {
            if (this >= val1 && this <= val2) return true;
            return false;
        }

        public int CompareTo(double other)
        {
            return this._CompareTo<double>(other);
        }
        #endregion

        #region string
        public static bool operator <=(ComparableValueWrapper x, string y)
        {
            return x.CompareTo(y) <= 0;
        }
        public static bool operator >=(ComparableValueWrapper x, string y)
        {
            return x.CompareTo(y) >= 0;
        }
        public static bool operator <(ComparableValueWrapper x, string y)
        {
            return x.CompareTo(y) < 0;
        }
        public static bool operator >(ComparableValueWrapper x, string y)
        {
            return x.CompareTo(y) > 0;
        }
        public static bool operator ==(ComparableValueWrapper x, string y)
        {
            return x.CompareTo(y) == 0;
        }
        public static bool operator !=(ComparableValueWrapper x, string y)
        {
            return x.CompareTo(y) != 0;
        }

        public bool IsBetween(string val1, string val2)
        {
            if (this >= val1 && this <= val2) return true;
            return false;
        }

        public int CompareTo(string other)
        {
            return this._CompareTo<string>(other);
        }


        /// <summary>
        /// Both sides are lower-cased with the current culture, which makes the test
        /// case-insensitive; a null argument throws.
        /// </summary>
        public bool StartsWith(string other)
        {
            return this._ConvertTo<string>().ToLower().StartsWith(other.ToLower());
        }
        public bool EndsWith(string other)
        {
            return this._ConvertTo<string>().ToLower().EndsWith(other.ToLower());
        }



        /// <summary>
        /// The pattern syntax comes from the Wildcard type, and a new matcher is built on every
        /// call.
        /// </summary>
        public bool Wildcard(string wildcardExpression)
        {
            Wildcard wc = new Wildcard(wildcardExpression, RegexOptions.IgnoreCase);

            return wc.IsMatch(this._ConvertTo<string>());
        }

        /// <summary>
        /// A new Regex is built on every call. IsMatch succeeds on a match anywhere in the text
        /// unless the pattern is anchored, and an invalid pattern throws ArgumentException.
        /// </summary>
        public bool RegEx(string regularExpression)
        {
            Regex RE = new Regex(regularExpression, RegexOptions.IgnoreCase);

            return RE.IsMatch(this._ConvertTo<string>());
        }

        /// <summary>
        /// Only the wrapped side is truncated to midnight, and the parsed string keeps any time of
        /// day, so a wrapped date compares as earlier than its own day at noon. Parsing follows the
        /// current culture and throws on malformed input.
        /// </summary>
        public int CompareDate(string toDate)
        {
            return this.AsDate().Date.CompareTo(DateTime.Parse(toDate));
        }

        /// <summary>
        /// Inclusive, so the same day counts as later. Any exception returns false, so false does
        /// not tell a bad date string apart from an earlier date.
        /// </summary>
        public bool LaterThan(string compareDate)
        {

            try
            {
                return this.CompareDate(compareDate) >= 0;
            }
            catch (Exception ex)
            {

                return false;
            }
        }

        /// <summary>
        /// Inclusive of the same day; as in LaterThan, any exception yields false.
        /// </summary>
        public bool EarlierThan(string compareDate)
        {
            try
            {
                return this.CompareDate(compareDate) <= 0;
            }
            catch (Exception ex)
            {

                return false;
            }
        }
        #endregion

        #region wrapper
        /// <summary>
        /// Both sides are converted to double, so even two wrapped ints produce a double result.
        /// </summary>
        public static double operator -(ComparableValueWrapper x, ComparableValueWrapper y)
        {

            return x._ConvertTo<double>() - y._ConvertTo<double>();
        }

        public static double operator +(ComparableValueWrapper x, ComparableValueWrapper y)
        {

            return x._ConvertTo<double>() + y._ConvertTo<double>();
        }

        public static double operator *(ComparableValueWrapper x, ComparableValueWrapper y)
        {

            return x._ConvertTo<double>() * y._ConvertTo<double>();
        }

        public static double operator /(ComparableValueWrapper x, ComparableValueWrapper y)
        {

            return x._ConvertTo<double>() / y._ConvertTo<double>();
        }

        #endregion




        #endregion
        public bool IsInt(int i)
        {
            return true;
        }

        /// <summary>
        /// Compares against the raw wrapped value, not another wrapper. obj matches when it is the
        /// same reference as _Value or when _Value.Equals(obj) is true, and null matches a wrapper
        /// whose value is null.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (obj == _Value) return true;
            else return _Value != null && _Value.Equals(obj);
        }
    }


}
