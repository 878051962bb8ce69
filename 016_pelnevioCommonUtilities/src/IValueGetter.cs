/*
 * Declares reading a value that is addressed by a string path.
 */
namespace pelnevio.Common.Utilities
{
    public interface IValueGetter
    {
        object ValueOf(string path);
    }
}
