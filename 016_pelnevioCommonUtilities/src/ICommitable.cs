/*
 * Declares asynchronous undo and commit of changes, each returning an integer.
 */
using System.Threading.Tasks;

namespace pelnevio.Common.Utilities
{
	public interface ICommitable
	{
		Task<int> UndoChangesAsync();
		Task<int> CommitChangesAsync();
	}
}
