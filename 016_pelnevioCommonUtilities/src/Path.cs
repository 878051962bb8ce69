using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.VisualBasic.CompilerServices;

namespace pelnevio.Common.Utilities
{

    /// <summary>
    /// Path defined by a chain of entries with a separator between the entries as a string
    /// </summary>
    /// 
    /// <remarks>
    /// - A Path can be added to be appended to the end of it (see <see cref="Append">Append</see>)
    /// - You may add another node with <see cref="AddNode">AddNode</see>
    /// - The topmost entry of the path may be retrieved using <see cref="Head">Head</see>, which
    ///   also allows you to retrieve the topmost entries.
    /// - The "tail"-part of the path may be retrieved using <see cref="Tail">Tail</see>; the first
    ///   node may be removed from this path by using <seealso cref="Pop">Pop</seealso>.
    /// </remarks>
    public class Path<T> : IEquatable<string>, IEquatable<Path<T>>
    {
        /// <summary>
        /// Recreated if the backing list is null, so the copy constructor can add to it before any
        /// list exists.
        /// </summary>
        private List<T> Queue
        {
            get
            {
                if (_Queue is null)
                {
                    _Queue = new List<T>();
                }

                return _Queue;
            }
        }

        #region "Methods"

        public void Append(Path<T> otherPath)
        {
            foreach (T item in otherPath.Nodes)
                AddNode(item);
        }

        /// <summary>
        /// A positive count gives the last count nodes, because Tail(count - Length) skips Length -
        /// count nodes. For example, on a.b.c.d, Tail(1) calls Tail(-3) and gives d. A negative
        /// count skips -count nodes from the start.
        /// </summary>
        public Path<T> Tail(int count)
        {
            Path<T> returnValue;
            if (count > 0)
                returnValue = count == Length ? new Path<T>(Queue) : Tail(checked(count - Length));
            else if (count < 0)
                returnValue = new Path<T>(Queue.Skip(checked(-count)));
            else
                returnValue = new Path<T>();
            return returnValue;
        }

        /// <remarks>
        /// If count is positive, the method returns the first "count" nodes from the beginning.
        /// If count is negative, it returns the whole path but the last "count" nodes.</remarks>
        public Path<T> Head(int count)
        {
            Path<T> returnValue;
            // For example, on a.b.c.d, Head(2) gives a.b, while Head(0) and Head(-1) give Length +
            // count nodes, here nothing and a.b.c.
            if (count > 0)
                returnValue = new Path<T>(Queue.Take(count));
            else
                returnValue = new Path<T>(Queue.Take(checked(Length + count)));
            return returnValue;
        }

        public T Head()
        {
            // Throws on an empty path.
            return Nodes[0];
        }

        /// <summary>
        /// Returns a copy, so changing the array does not change the path.
        /// </summary>
        public T[] Nodes
        {
            get
            {
                return Queue.ToArray();
            }
        }

        public void AddNode(T item)
        {
            Queue.Add(item);
        }

        public int Length
        {
            get
            {
                // Reads the field directly; every constructor sets it, so it is never null here.
                return _Queue.Count;
            }
        }

        /// <summary>
        /// Removes from the front, which moves every remaining node, and throws on an empty path.
        /// </summary>
        public T Pop()
        {
            T first = Queue[0];
            Queue.RemoveAt(0);
            return first;
        }

        public string Separator
        {
            get
            {
                return _Separator;
            }
            set
            {
                _Separator = value;
            }
        }

        /// <summary>
        /// Nodes are joined with Separator; because the check is on the string built so far, a
        /// first node whose text is empty gets no separator after it.
        /// </summary>
        public override string ToString()
        {
            string path = "";
            foreach (T node in Queue)
            {
                if (path != "")
                    path += Separator;
                path += node.ToString();
            }
            return path;
        }

        #endregion
        #region "Constructors"

        public Path()
        {
            Separator = ".";
            _Queue = new List<T>();
        }

        public Path(Path<T> p)
        {
            Separator = ".";
            // The copy always gets "." as its separator, not the separator of p.
            Queue.AddRange(p._Queue);
        }

        public Path(IEnumerable<T> d)
        {
            Separator = ".";
            _Queue = new List<T>(d);
        }

        #endregion

        #region "Property Methods"
        #region "Private Members"
        private List<T> _Queue;
        private string _Separator;
        #endregion
        #endregion
        /// <summary>
        /// Equality compares only the text, so paths using different separators or node types that
        /// print the same count as equal.
        /// </summary>
        public bool Equals(string other)
        {
            return other.Equals(ToString());
        }
        public bool Equals(Path<T> other)
        {
            return Equals(other.ToString());
        }
    }
}
