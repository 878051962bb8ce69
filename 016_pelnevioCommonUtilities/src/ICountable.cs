/*
 * Exposes a read-only integer Amount for objects that can be counted.
 */
namespace pelnevio.Common.Utilities
{
    public interface ICountable
    {
        int Amount { get; }
    }
}
