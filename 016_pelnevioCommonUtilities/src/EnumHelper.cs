/*
 * Tests whether all bits of a mask are set in a value; the protected overloads cover each integer
 * width, and EnumHelperLong makes the long one public.
 */
namespace pelnevio.Common.Utilities
{
    public class EnumHelper
    {
        /// <summary>
        /// Example: value 6 (binary 110) with checkfor 2 gives 2, so true; with checkfor 5 it gives
        /// 4, so false; checkfor 0 is always true.
        /// </summary>
        protected static bool BitCheck(byte value, byte checkfor)
        {
            return (value & checkfor) == checkfor;
        }

        protected static bool BitCheck(sbyte value, sbyte checkfor)
        {
            return (value & checkfor) == checkfor;
        }

        protected static bool BitCheck(short value, short checkfor)
        {
            return (value & checkfor) == checkfor;
        }

        protected static bool BitCheck(int value, int checkfor)
        {
            return (value & checkfor) == checkfor;
        }

        protected static bool BitCheck(long value, long checkfor)
        {
            return (value & checkfor) == checkfor;
        }
    }

    public class EnumHelperLong : EnumHelper
    {
        public static bool Contains(long sum, long testfor)
        {
            return BitCheck(sum, testfor);
        }
    }
}
