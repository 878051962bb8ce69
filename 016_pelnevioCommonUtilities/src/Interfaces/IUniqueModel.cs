/*
 * Gives a model a read-only string key, UniqueModelKey.
 */
namespace pelnevio.Common.Utilities.Interfaces {
    public interface IUniqueModel {
        string UniqueModelKey { get; }
    }
}
