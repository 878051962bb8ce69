/*
 * Collects static helpers for timing, hashing, byte and GUID mixing, string repetition, directory
 * preparation, reflection lookups, random values and null-tolerant comparison. Most methods are
 * independent, but RandomNumber is the shared core for SelectOneAtRandom, RandomDate and
 * ThrowAtRandom, and they all use one static Random. Errors are mostly caught, logged through the
 * shared log and turned into a neutral result such as false or 0. LastUtilityException keeps the
 * most recent stored error after logging it.
 */
using pelnevio.Common.Logging;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq.Expressions;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Security.Cryptography;
using System.Text;
using System.Threading;


namespace pelnevio.Common.Utilities
{
    /// <summary>
    /// A handy collection of stateless methods
    /// </summary>
    public static class Helpers
    {
        private static Exception _LastUtilityException;
        private static pelnevio.Common.Logging.LogService log = new pelnevio.Common.Logging.LogService(NLog.LogManager.GetCurrentClassLogger());

        /// <summary>
        /// Prevent Yielding by spinning
        /// </summary>
        public static void BusyWait(int milliseconds)
        {
            var sw = new Stopwatch();
            sw.Start();
            // Keeps the CPU busy instead of sleeping, checking the stopwatch after each spin; a
            // zero or negative value returns at once.
            while (sw.ElapsedMilliseconds < milliseconds)
                Thread.SpinWait(1000);
            sw.Stop();
        }

        public static bool ForceTypeReference<T>()
        {
            // Builds and invokes a delegate over T with default(T), so the result is always true.
            return new Func<T, bool>(x => true)(default);
        }
        // send a ByVal typed variable as an object, momentarily fits into an object reference.
        // this avoids problems with sending a reference down
        // passed byref so we won't mess with the cast-to-ness of the source when it comes back
        public static bool TryCastTo(object obj, Type targetType, ref object newObject)
        {
            try
            {
                // Convert.ChangeType needs a convertible source, and failure leaves newObject
                // unchanged.
                newObject = Convert.ChangeType(RuntimeHelpers.GetObjectValue(obj), targetType);
            }
            catch (Exception ex)
            {
                //An exception will be thrown if the types are not convertible
                return false;
            }

            return true;
        }

        public static double DaysBetween(DateTime d1, DateTime d2)
        {
            // The result is fractional and negative when d2 is earlier; 36 hours apart gives 1.5.
            return (d2 - d1).TotalDays;
        }

        public static string GetMonthName(int month, bool abbr = false)
        {
            // German month names are produced; the year is only there to build a valid date, and a
            // month outside 1 to 12 makes the DateTime constructor throw.
            return abbr ? new DateTime(2010, month, 1).ToString("MMM", System.Globalization.CultureInfo.GetCultureInfo("de-de")) : new DateTime(2010, month, 1).ToString("MMMM", System.Globalization.CultureInfo.GetCultureInfo("de-de"));
        }

        public static long TS()
        {
            var now = DateTime.Now;
            // Ticks are rounded to whole seconds, so calls within the same second return the same
            // value.
            return Convert.ToInt64(Math.Round(now.Ticks / (double)TimeSpan.TicksPerSecond));   // Unique as long as
                                                                                      // frequency of calls is less than 1 Hz
        }

        public static string GetAndCreatePath(string path, bool WipeIfExists = false)
        {
            // When the directory exists and WipeIfExists is set, its files and subdirectories are
            // removed but the directory itself is kept.
            if (!Directory.Exists(path))
                Directory.CreateDirectory(path);
            else if (WipeIfExists)
            {
                var d = new DirectoryInfo(path);
                foreach (FileInfo file in d.EnumerateFiles())
                {
                    try
                    {
                        // A file that cannot be deleted is logged and skipped so the rest are
                        // still tried.
                        file.Delete();
                    }

                    catch (Exception ex)
                    {
                        log.Warn(ex, string.Format("Could not delete {0}", file.FullName));
                    }
                }

                foreach (DirectoryInfo dir in d.EnumerateDirectories())
                {
                    try
                    {
                        dir.Delete(true);
                    }

                    catch (Exception ex)
                    {
                        log.Warn(ex, string.Format("Could not delete {0}", dir.FullName));
                    }
                }
            }

            return path;
        }

        public static string TextToSHA256(string source)
        {
            using (var sha256 = SHA256.Create())
            {
                // Hashes the UTF-8 bytes and returns 64 lowercase hex characters.
                return BitConverter.ToString(sha256.ComputeHash(System.Text.Encoding.UTF8.GetBytes(source))).Replace("-", "").ToLower();
            }
        }

        public static string ByteArrayToSHA256(byte[] source)
        {
            using (var sha256 = SHA256.Create())
            {
                return BitConverter.ToString(sha256.ComputeHash(source)).Replace("-", "").ToLower();
            }
        }

        public static byte[] SHA256ToByteArray(string source)
        {
            int x = source.Length / 2;
            var b = new byte[x + 1];
            // Reads the string two hex digits at a time, one byte per pair.
            for (int i = 0, loopTo = x - 1; i <= loopTo; i++)
                b[i] = byte.Parse(source.Substring(i * 2, 2), System.Globalization.NumberStyles.HexNumber);

            return b;
        }

        public static byte[] XORByteArray(byte[] a1, byte[] a2)
        {
            int x = a1.Length - 1;
            for (int i = 0, loopTo = x; i <= loopTo; i++)
                a1[i] = (byte)(a1[i] ^ a2[i % a2.Length]);
            return a1;
        }

        public static string TimeToken(long ticks, System.Guid salt)
        {
            var sb = BitConverter.GetBytes(ticks);
            var b = salt.ToByteArray();
            // The 8 tick bytes are XORed with the first 8 of the 16 GUID bytes, then hashed to a
            // hex string.
            var sum = XORByteArray(sb, b);
            return ByteArrayToSHA256(sum);
        }

        /// <summary>
        /// Utility function for performance testing
        /// </summary>
        /// <param name="actionToTime">the method in question, as a delegate</param>
        /// <param name="param">the argument passed to the method</param>
        /// <returns>elapsed time in milliseconds</returns>
        public static long TimeAction<InType>(Action<InType> actionToTime, InType param)
        {
            var sw = new Stopwatch();
            sw.Start();
            actionToTime(param);
            sw.Stop();
            return sw.ElapsedMilliseconds;
        }

        public static string Strings(string s, int repeat)
        {
            string outString = "";
            int Loopto = repeat;
            // A zero or negative repeat skips the loop and yields "".
            for (int i = 1, loopTo = Loopto; i <= loopTo; i++)
                outString += s;
            return outString;
        }

        public static string Indent(string s, int depth, string indenter = "\t")
        {
            // Prepends depth copies of indenter, so depth 2 with the default gives two tabs before
            // s.
            return Strings(indenter, depth) + s;
        }

        public static Exception LastUtilityException
        {
            get
            {
                return _LastUtilityException;
            }

            set
            {
                // Logs before storing; a type-load failure also gets each of its loader exceptions
                // logged separately.
                if (value is System.Reflection.ReflectionTypeLoadException)
                {
                    log.Error(value, "Type Load Exception in Helper");
                    foreach (Exception ex in ((ReflectionTypeLoadException)value).LoaderExceptions)
                        log.Error(ex, "Error");
                }

                else
                {
                    log.Error(value, "Error in Helper");
                }

                _LastUtilityException = value;
            }
        }


        public static void Construct(Type t)
        {
            // Forces the static constructor of t to run; the runtime runs it at most once per
            // type.
            RuntimeHelpers.RunClassConstructor(t.TypeHandle);
        }

        public static IEnumerable<Type> FindDerivedTypes(Type baseType)
        {
            // Searches only the assembly that declares baseType.
            return FindDerivedTypes(baseType.Assembly, baseType);
        }

        public static IEnumerable<Type> FindDerivedTypes(Assembly assembly, Type baseType)
        {
            IEnumerable<Type> retList;
            try
            {
                var derivedTypes = new List<Type>();
                if (assembly != null)
                {
                    // Only exported (public) types are examined, and a null assembly yields an
                    // empty list.
                    foreach (Type t in assembly.GetExportedTypes())
                    {
                        try
                        {
                            // Keeps concrete, closed types that can be assigned to baseType,
                            // excluding baseType itself by name; a failure on one type is logged
                            // and that type is skipped.
                            if (baseType.IsAssignableFrom(t) && Operators.CompareString(t.ToString(), baseType.ToString(), false) != 0 && t.IsAbstract == false && t.ContainsGenericParameters == false)

                                // the convoluted "string" comparison is required because directly comparing the two matching types does not always come out equal. moral of the story: don't use system types as singleton identifiers
                                derivedTypes.Add(t);
                        }
                        catch (Exception ex)
                        {
                            log.Warn(ex, "While Getting Derived Types");
                        }
                    }
                }

                retList = derivedTypes;
            }
            catch (Exception ex)
            {
                // A failure outside the per-type checks, such as while listing the types, is
                // wrapped with the base type and assembly names.
                throw new TypeHelperException("Finding derived types", baseType, assembly, ex);
            }

            return retList;
        }

        public static long EnumToByteValue(IEnumerable<byte> EnumValues)
        {
            long sum = 0L;
            foreach (byte b in EnumValues)
                sum += b;
            return sum;
        }

        public static string StringValue(object o, string NoValueString = "<nv>")
        {
            if (o == null)
                return NoValueString;
            return o.ToString();
        }

        public static Guid MergeGuids(Guid guid1, Guid guid2)
        {
            var outName = new byte[16];
            byte[] g1 = guid1.ToByteArray();
            byte[] g2 = guid2.ToByteArray();
            int i = 0;
            do
            {
                // Byte-wise XOR of the two GUIDs, so the order of the arguments does not change
                // the result.
                outName[i] = (byte)(g1[i] ^ g2[i]);
                i = checked(i + 1);
            }
            while (i <= 15);
            return new Guid(outName);
        }

        public static DateTime _BeginningOfTime = new DateTime(2018, 1, 1);

        public static int CurrentUTCSeconds()
        {
            var utc = DateTime.UtcNow;
            TimeSpan span = utc.Subtract(_BeginningOfTime);
            // Seconds since _BeginningOfTime, rounded by Convert.ToInt32, which throws
            // OverflowException once the span exceeds the int range.
            return Convert.ToInt32(span.TotalSeconds);
        }

        private static Random r = new Random();

        public static int RandomNumber(int lowerbound, int upperbound)
        {
            // Random.Next excludes its upper limit, so the +1 makes upperbound reachable:
            // RandomNumber(1, 6) returns 1 to 6.
            return r.Next(lowerbound, upperbound + 1);
        }

        public static T SelectOneAtRandom<T>(IList<T> choices)
        {
            // Picks an index from 0 to Count - 1; an empty list ends up indexing position 0 and
            // throws.
            return choices[RandomNumber(0, choices.Count - 1)];
        }

        public static DateTime RandomDate(DateTime minDate, DateTime maxDate)
        {
            int idiff;
            var ts = maxDate.Subtract(minDate);
            idiff = ts.Days;
            // Whole days only, inclusive of both ends, and the time of day comes from minDate.
            return minDate.AddDays(RandomNumber(0, idiff));
        }

        public static void ThrowAtRandom(double chance)
        {
            int test = RandomNumber(0, 100);
            // test takes 101 values (0 to 100); a chance of 0.25 gives a threshold of 25, so it
            // throws for 25 of them.
            if (test < (int)Math.Round(chance * 100))
                throw new Exception("This is an intentional Exception thrown at Random");
        }

        public static int NullCompareWrapper<T>(object x, object y, Func<T, T, int> comparer)
        {
            if (x is null)
            {
                if (y is null)
                    return 0; // both are null, so equal 
                else
                    return -1; // x is null, y not, so y must be greater 
            }
            // 'ok, so y could still be null. 
            else if (y is null) // x can't be, but y could be null, therefore x>y
            {
                return 1; // so x>y
            }

            // neither x nor y are null
            else
            {
                try
                {
                    // Both objects are converted to T with the Visual Basic runtime conversion
                    // before the supplied comparer runs.
                    return comparer(Conversions.ToGenericParameter<T>(x), Conversions.ToGenericParameter<T>(y));
                }
                catch (Exception ex)
                {
                    // if anything (like conversion problems) occurs, just return 0
                    log.Warn(ex, "Type conversion failed");
                    return 0;
                }
            }
        }

        public static int DefaultCompare(object v1, object v2)
        {
            try
            {
                // Nulls sort first; otherwise v1's IComparable is used, then v2's with the sign
                // flipped so the order stays the same, then a comparison of ToString values.
                if (v1 == null)
                    return v2 == null ? 0 : -1; // x is null, y not, so y must be greater 
                else if (v2 == null) // x can't be, but y could be null, therefore x>y
                    return 1; // so x>y
                else if (v1 is IComparable)
                    return ((IComparable)v1).CompareTo(RuntimeHelpers.GetObjectValue(v2));
                else if (v2 is IComparable)
                    return -((IComparable)v2).CompareTo(RuntimeHelpers.GetObjectValue(v1));
                else
                    return v1.ToString().CompareTo(v2.ToString());
            }
            catch (Exception ex)
            {
                // if anything (like conversion problems) occurs, just return 0
                log.Warn(ex, "in DefaultCompare");
                return 0;
            }
        }
    }

    internal class TypeHelperException : Exception
    {
        /// <summary>
        /// The message combines the text with the full names of the type and the assembly.
        /// </summary>
        public TypeHelperException(string message, Type sourceType, Assembly sourceAssembly, Exception innerException) : base(string.Format("{0} (type:{1} ass:{2}", message, sourceType.FullName, sourceAssembly.FullName), innerException)
        {
        }
    }
}
