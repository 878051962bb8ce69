/*
 * Declares an asynchronous clean-up that takes a timeout and returns a boolean.
 */
using System.Threading.Tasks;

namespace pelnevio.Common.Utilities
{
    public interface ICleanUp
    {
        Task<bool> CleanUp(int timeout);
    }
}
