/*
 * Declares writing a value at a string path and returns a string.
 */
namespace pelnevio.Common.Utilities
{
    public interface IValueSetter
    {
        string SetValue(string path, object value);
    }
}
