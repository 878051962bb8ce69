/*
 * Checks that renaming through the tree changes the real directory on disk, not just the nodes.
 * The constructor builds a fresh temporary directory holding one folder with one file, and Dispose
 * removes it again. The test renames the file and then its folder, checks the disk, and lists a
 * newly built tree.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using pelnevio.Common.Utilities.FileTree;
using Xunit;

namespace pelnevio.Common.Utilities.Tests
{
    /// <summary>
    /// The local file explorer's tree (UriTree over FileTreeProvider), as the explorer control builds it.
    /// </summary>
    public class FileTreeTests : IDisposable
    {
        /// <summary>
        /// xUnit creates a new instance for each test, so every test gets its own uniquely named
        /// directory.
        /// </summary>
        private readonly string _Dir = Path.Combine(Path.GetTempPath(), "tree-" + Guid.NewGuid().ToString("N"));

        public FileTreeTests()
        {
            Directory.CreateDirectory(Path.Combine(_Dir, "Eingang"));
            File.WriteAllText(Path.Combine(_Dir, "Eingang", "brief.txt"), "Brief");
        }

        /// <summary>
        /// The delete is recursive, so the renamed folder and file go with it.
        /// </summary>
        public void Dispose() => Directory.Delete(_Dir, true);

        [Fact]
        public async Task RenamedItemsStayInTheirFolder()
        {
            var tree = new UriTree(new Uri(_Dir), new FileTreeProvider());
            // Single() also asserts that the tree shows exactly the one fixture entry at each
            // level.
            var folder = (await tree.Root.GetChildrenAsnyc()).Single();
            var file = (await folder.GetChildrenAsnyc()).Single();

            // The file is renamed while its folder still has the old name; the folder rename
            // afterwards must carry the already renamed file along.
            Assert.Equal("Antwort 1.txt", await tree.RenameNode(file, "Antwort 1.txt"));
            Assert.Equal("Eingang alt", await tree.RenameNode(folder, "Eingang alt"));

            Assert.Equal("Brief", File.ReadAllText(Path.Combine(_Dir, "Eingang alt", "Antwort 1.txt")));
            Assert.Equal(new[] { "Eingang alt" }, Directory.GetFileSystemEntries(_Dir).Select(Path.GetFileName));

            // A second tree lists the directory afresh, so the names cannot come from the first
            // tree's nodes.
            var relisted = (await new UriTree(new Uri(_Dir), new FileTreeProvider()).Root.GetChildrenAsnyc()).Single();
            Assert.Equal("Eingang alt", relisted.Name);
            Assert.Equal("Antwort 1.txt", (await relisted.GetChildrenAsnyc()).Single().Name);
        }
    }
}
