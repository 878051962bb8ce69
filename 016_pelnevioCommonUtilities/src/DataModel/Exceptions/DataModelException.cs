/*
 * Data model exceptions: DataModelException is the common base with the standard three
 * constructors, and ChildNotFoundException writes the missing child's path into its message.
 */
using System;

namespace pelnevio.Common.Utilities.DataModel.Exceptions
{
    public class DataModelException : Exception
    {
        public DataModelException() : base() { }

        public DataModelException(string message) : base(message) { }

        public DataModelException(string message, Exception innerException) : base(message, innerException) { }


    }

    public class ChildNotFoundException : DataModelException
    {
        public ChildNotFoundException(string path)
            :
            base(string.Format("Child {0} could not be found", path))
        { }
    }
}
