/*
 * Carries the outcome of a file action: a success flag that stays false until set, and an
 * exception the caller may attach.
 */
using System;

namespace pelnevio.Common.Utilities.FileTree
{
    public class FileActionResult
    {
        bool _Success = false;
        Exception _ThrownException;

        public bool Success { get { return _Success; } set { _Success = value; } }
        public Exception ThrownException { get { return _ThrownException; } set { _ThrownException = value; } }
    }
}
