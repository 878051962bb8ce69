/*
 * Operations on a whole file tree under Root: delete, move, rename and insert nodes, each
 * asynchronous; InsertFiles yields an int and RenameNode a string.
 */
using System.Collections.Generic;
using System.Threading.Tasks;

namespace pelnevio.Common.Utilities.FileTree {
    public interface IFileTree {
        IFileNode Root { get; }
        Task<bool> DeleteAsync(IFileNode node);
        Task<bool> MoveNode(IFileNode sourceNode, IFileNode targetNode);

        Task<int> InsertFiles(IEnumerable<string> pathlist, IFileNode targetNode);

        Task<string> RenameNode(IFileNode targetNode, string newName);
    }
}
