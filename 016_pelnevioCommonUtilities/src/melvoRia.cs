/*
 * An empty public class with no members of its own.
 */
namespace pelnevio.Common.Utilities
{
    public class melvoRia
    {
    }
}
