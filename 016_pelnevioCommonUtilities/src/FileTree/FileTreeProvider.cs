/*
 * Implements the URI provider over the local file system, reading each URI through its LocalPath.
 * Listing returns subfolders before files. Move, delete, copy-in and rename pick the Directory or
 * File API depending on whether the path is a directory, and they report failure through their
 * return value instead of throwing. The base class wraps the move, delete and insert hooks and
 * raises change notifications, while rename is called directly and raises none here. All work runs
 * synchronously and is handed back as an already completed task.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.VisualBasic.CompilerServices;

namespace pelnevio.Common.Utilities.FileTree
{
    public class FileTreeProvider : UriTreeProviderBase
    {
        public FileTreeProvider()
        {
            // Notifications go to the shared default MvvmLight messenger, so listeners registered
            // there under a folder's URI string receive them.
            Messenger = GalaSoft.MvvmLight.Messaging.Messenger.Default;
        }
        public override Task<IEnumerable<UriInfo>> GetContentAsync(Uri parentUri)
        {
            // Given an absolute folder path, the enumerations already yield absolute paths, and
            // Path.Combine returns its second argument unchanged when that argument is rooted. A
            // missing or unreadable folder makes this throw instead of returning an empty list.
            return Task.FromResult(
                 Directory.EnumerateDirectories(parentUri.LocalPath).Select(dirname => UriInfo.Folder(new Uri(Path.Combine(parentUri.LocalPath, dirname))))
                .Concat(Directory.EnumerateFiles(parentUri.LocalPath).Select(filename => UriInfo.File(new Uri(Path.Combine(parentUri.LocalPath, filename)))))
                );
        }
        public override Task<bool> _MoveUriAsync(Uri sourceUri, Uri targetUri)
        {
            try
            {
                // Any exception, for example from an existing target, turns into false rather than
                // propagating.
                if(FileHelper.IsDirectory(sourceUri.LocalPath))
                {
                    Directory.Move(sourceUri.LocalPath, targetUri.LocalPath);
                }
                else
                {
                    File.Move(sourceUri.LocalPath, targetUri.LocalPath);
                }
                return Task.FromResult(true);
            }
            catch (System.Exception ex)
            {
                return Task.FromResult(false);
            }
        }
        public override Task<bool> _DeleteUriAsync(Uri targetUri)
        {
            try
            {
                if (FileHelper.IsDirectory(targetUri.LocalPath))
                {
                    // The true flag deletes the folder together with all of its contents.
                    Directory.Delete(targetUri.LocalPath, true);
                }
                else
                {
                    File.Delete(targetUri.LocalPath);
                }
                return Task.FromResult(true);
            }
            catch (System.Exception ex)
            {
                return Task.FromResult(false);
            }
        }
        public override Task<int> _InsertFilesAsync(IEnumerable<string> pathlist, Uri uri)
        {
            try
            {
                int i = 0;
                foreach (string s in pathlist)
                {
                    try
                    {
                        // Each entry must be an absolute path or URI string. A failing entry is
                        // skipped and not counted, so the result is the number of files actually
                        // copied.
                        Uri thisUri = new Uri(s);
                        // The copy keeps the source file name and goes inside the folder uri.
                        // Without overwrite, File.Copy fails when that name already exists there.
                        var targetUri = UriHelper.MoveFile(thisUri, uri);
                        File.Copy(thisUri.LocalPath, targetUri.LocalPath);
                        i = checked(i + 1);
                    }
                    catch (System.Exception ex)
                    {
                    }
                }
                return Task.FromResult(i);
            }
            catch (System.Exception ex)
            {
                // This is reached only when enumerating pathlist itself throws, because per-file
                // errors, overflow included, are caught by the inner handler.
                return Task.FromResult(-1);
            }
        }

        /// <summary>
        /// The item keeps its folder and takes the new name. Returns an empty string on failure.
        /// </summary>
        public override Task<string> RenameNodeAsync(Uri uri, string newName)
        {
            try
            {
                // For example, C:\data\a.txt renamed to b.txt targets C:\data\b.txt, because the
                // escaped name is unescaped again by LocalPath.
                var target = UriHelper.Rename(uri, newName).LocalPath;
                if (FileHelper.IsDirectory(uri.LocalPath))
                {
                    Directory.Move(uri.LocalPath, target);
                }
                else
                {
                    File.Move(uri.LocalPath, target);
                }
                // On success the result is the new name as it was passed in, not the full path.
                return Task.FromResult(newName);
            }
            catch (System.Exception ex)
            {
                return Task.FromResult("");
            }
        }
    }
}
