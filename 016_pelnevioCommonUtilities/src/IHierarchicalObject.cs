/*
 * Gives an object a settable parent of the same interface type.
 */
namespace pelnevio.Common.Utilities
{
	public interface IHierarchicalObject
	{
		IHierarchicalObject Parent { get; set; }
	}
}
