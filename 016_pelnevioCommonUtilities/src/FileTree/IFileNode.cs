/*
 * One node of a file tree: its name, node type and UriInfo, its children loaded asynchronously,
 * and a ContentChanged event; nodes compare through IEquatable.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace pelnevio.Common.Utilities.FileTree {
    public interface IFileNode : IEquatable<IFileNode> {
        delegate void ContentChangedEventHandler(object sender, EventArgs arg);

        enum NodeTypes {
            File,
            Folder,
            Unknown,
            Root
        }

        string Name { get; }
        Task<IEnumerable<IFileNode>> GetChildrenAsnyc();
        NodeTypes NodeType { get; }
        UriInfo UriInfo { get; }
        event ContentChangedEventHandler ContentChanged;
    }
}
