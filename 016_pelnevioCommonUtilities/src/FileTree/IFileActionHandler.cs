/*
 * Lets callers hand a file-tree action, currently only node deletion, to an asynchronous handler.
 */
using System.Threading.Tasks;

namespace pelnevio.Common.Utilities.FileTree {
    public enum ActionTypes {
        DeleteNode
    }

    public interface IFileActionHandler {
        Task<FileActionResult> CommitActionAsync(ActionTypes action, IFileNode node);
    }
}
