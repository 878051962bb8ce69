/*
 * Abstract ID sequence: FirstID starts it, and NextID derives each next ID.
 */
namespace pelnevio.Common.Utilities
{
    public abstract class UniqIDFactory<T>
    {
        public abstract T NextID(T currentID);
        public abstract T FirstID { get; }

    }


}
