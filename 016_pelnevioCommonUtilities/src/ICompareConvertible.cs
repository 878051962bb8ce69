/*
 * Declares converting the implementing object to a value of type T.
 */
namespace pelnevio.Common.Utilities
{
    public interface ICompareConvertible<T>
    {
        T ConvertTo();
    }
}
