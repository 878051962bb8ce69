/*
 * Declares a readable and writable Value, once as object and once typed as T.
 */
namespace pelnevio.Common.Utilities
{
    public interface IAsyncValue
    {
        object Value { get; set; }
    }
    
    public interface IAsyncValue<T>
    {
        #region Properties

        T Value { get; set; }
    
        #endregion
    }
}
