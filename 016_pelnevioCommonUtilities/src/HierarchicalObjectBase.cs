using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using GalaSoft.MvvmLight;
using pelnevio.Common.Logging;

namespace pelnevio.Common.Utilities
{
    /// <summary>
    /// base class for object that are organized hierarchically
    /// parents own children, not the other way around
    ///
    /// inherits from ObservableObject
    /// </summary>
    public abstract class HierarchicalObjectBase : ObservableObject, IEquatable<HierarchicalObjectBase>, IPathProvider<string>
    {
        private HierarchicalObjectBase _Parent;
        private IEnumerable<HierarchicalObjectBase> _Children;
        protected abstract string _GetID();
        private static readonly LogService log = new LogService(NLog.LogManager.GetCurrentClassLogger());

        protected HierarchicalObjectBase()
        { }


        public string ID
        {
            get
            {
                return _GetID();
            }
        }


        /// <summary>
        /// finds the first immediate child that matches the predicate
        /// applies the predicate to this object and all children of this object
        /// </summary>
        /// <typeparam name="T">a type that inherits from HierarchicalObjectBase</typeparam>
        /// <param name="predicate"></param>
        /// <returns></returns>
        protected T FindChildByPredicate<T>(Func<T, bool> predicate) where T : HierarchicalObjectBase
        {
            // the check covers this node first, so the search is depth-first pre-order and can
            // return this object itself, not only a child; it reaches every descendant, not just
            // immediate children
            if (this is T && predicate((T)this)) return (T)this;

            // iterates over a snapshot so the predicate may reparent nodes during the search
            // without invalidating the enumeration
            foreach (var child in Children.ToArray())
            {
                var res = child.FindChildByPredicate(predicate);
                if (res != null) return res;
            }

            return null;
        }

        public HierarchicalObjectBase Parent
        {
            get { return _Parent; }
            set
            {
                // detaches from the old parent before attaching to the new one, so a node is never
                // listed under two parents; setting the same parent again removes and re-adds it
                // at the end of that parent's list
                if(_Parent!=null)
                    _Parent.RemoveChild(this);

                _Parent = value;

                if (_Parent != null)
                    _Parent.AddChild(this);

                // Root is derived from Parent, so both change notifications are raised together
                RaisePropertyChanged("Parent");
                RaisePropertyChanged("Root");
            }
        }


        public HierarchicalObjectBase Root
        {
            get
            {
                // walks the Parent chain recursively; a cycle in the chain would recurse without
                // end
                if (IsRoot)
                    return this;
                else
                    return Parent.Root;
            }
        }

        public bool IsRoot { get { return Parent == null; } }



        /// <summary>
        /// overrides must return something castable to IList, because ChildrenList casts this value
        /// and AddChild and RemoveChild write through it
        /// </summary>
        public virtual IEnumerable<HierarchicalObjectBase> Children
        {
            get
            {
                // created lazily on first access; a node that never gets children still returns an
                // empty list, never null
                if (_Children == null) _Children = new List<HierarchicalObjectBase>();

                return _Children;
            }
        }

        public int ChildrenCount
        {
            get
            {
                // Count() on a list is constant time, but it also runs on whatever an override of
                // Children returns
                return Children.Count();
            }
        }


        /// <summary>
        /// removes a child from the Children list
        /// 
        /// * parent only: to add a child, just set Parent on the child
        /// </summary>
        /// <param name="child"></param>
        private void RemoveChild(HierarchicalObjectBase child)
        {
            ChildrenList.Remove(child);
            RaisePropertyChanged("ChildrenCount");
        }

        /// <summary>
        /// add a child to the Children list
        /// </summary>
        /// <param name="child"></param>
        private void AddChild(HierarchicalObjectBase child)
        {
            ChildrenList.Add(child);
            RaisePropertyChanged("ChildrenCount");
        }

        protected IList<HierarchicalObjectBase> ChildrenList
        {
            get
            {
                // the cast throws InvalidCastException if an override of Children returns
                // something that is not an IList
                return (IList < HierarchicalObjectBase >)Children;
            }
        }

        #region TreeBubbling


        /// <summary>
        /// enum for direction of bubbling
        /// </summary>
        public enum BubbleDirection
        {
            None,
            BubbleUp,
            BubbleDown
        }



        /// <summary>
        /// shortcut/type definition for tree action
        /// </summary>
        public delegate Task<TaskResult> HierarchicalActionAsync<TaskResult>(HierarchicalObjectBase obj, object arg);

        /// <summary>
        /// bubbles up the tree and applies a given async function to all nodes
        /// </summary>
        /// <typeparam name="TResult"></typeparam>
        /// <param name="action"></param>
        /// <returns></returns>
        public async Task<IEnumerable<HierarchicalActionResult<TaskResult>>> BubbleUpAsync<TaskResult>(
            HierarchicalActionAsync<TaskResult> action, object arg)
        {
            List<HierarchicalActionResult<TaskResult>> results = new List<HierarchicalActionResult<TaskResult>>();
            
            try
            {

                // the current node is processed before its ancestors, so results run from this
                // node to the root, e.g. leaf, parent, root
                results.Add(await HierarchicalActionResult<TaskResult>.ApplyAsync(action, this, arg));

                // each ancestor wraps its own results, so a failure near the root is wrapped once
                // per level in FrameworkException and logged at every level
                if(!IsRoot)
                    results.AddRange(await Parent.BubbleUpAsync(action, arg));

            }
            catch (Exception ex)
            {
                log.Error(ex, "Error while Bubbeling up");
                throw new FrameworkException("Error while Bubbeling up", ex);
            }

            return results;

        }

        /// <summary>
        /// generic delegate for any hierarchical action
        /// </summary>
        /// <typeparam name="TResult"></typeparam>
        /// <param name="obj"></param>
        /// <param name="arg"></param>
        /// <returns></returns>
        public delegate TResult HierarchicalAction<TResult>(HierarchicalObjectBase obj, object arg);


        /// <summary>
        /// bubbles up the tree and applies a given function to all nodes
        /// </summary>
        /// <typeparam name="TActionResult"></typeparam>
        /// <param name="action"></param>
        /// <returns></returns>
        public IEnumerable<HierarchicalActionResult<TActionResult>> BubbleUp<TActionResult>(
            HierarchicalAction<TActionResult> action, object arg)
        {
            List<HierarchicalActionResult<TActionResult>> results = new List<HierarchicalActionResult<TActionResult>>();

            try
            {
                // results are ordered from this node up to the root; the first exception stops the
                // walk and no partial results are returned
                results.Add(HierarchicalActionResult<TActionResult>.Apply(action, this, arg));
                if (!IsRoot)
                    results.AddRange(Parent.BubbleUp(action, arg));
            }
            catch (Exception ex)
            {
                log.Error(ex, "Error while bubbleling up sync");
                throw new FrameworkException("Error while bubbleling up sync");
            }

            return results;

        }

        /// <summary>
        /// bubbles up the tree and applies a given action to all nodes
        /// </summary>
        /// <typeparam name="TResult"></typeparam>
        /// <param name="action"></param>
        /// <returns></returns>
        public void BubbleUp(Action<HierarchicalObjectBase> action)
        {
            // unlike the other bubbling methods this one does not catch, log or wrap exceptions
            action(this);
            if (!IsRoot)
                Parent.BubbleUp(action);
        }



        /// <summary>
        /// result of a tree action applied to a single node
        /// </summary>
        public class HierarchicalActionResult<TResultType>
        {
            public string ID;
            public TResultType Result;


            public static HierarchicalActionResult<TResultType> Apply(HierarchicalAction<TResultType> action, HierarchicalObjectBase toObject, object arg)
            {
                // the action runs before ID is read, so an action that changes the node's identity
                // records the new ID
                TResultType result = action(toObject, arg);

                HierarchicalActionResult<TResultType> ret = new HierarchicalActionResult<TResultType>();
                ret.ID = toObject.ID;
                ret.Result = result;

                return ret;
            }

            public static async Task<HierarchicalActionResult<TResultType>> ApplyAsync(HierarchicalActionAsync<TResultType> action, HierarchicalObjectBase toObject, object arg)
            {
                TResultType result = await action(toObject, arg);

                HierarchicalActionResult<TResultType> ret = new HierarchicalActionResult<TResultType>();
                ret.ID = toObject.ID;
                ret.Result = result;

                return ret;
            }



        }


        /// <summary>
        /// bubbles down the tree and applies a given async function to all nodes
        /// </summary>
        /// <typeparam name="TResult"></typeparam>
        /// <param name="action"></param>
        /// <returns></returns>
        public async Task<IEnumerable<HierarchicalActionResult<TaskResult>>> BubbleDownAsync<TaskResult>(
            HierarchicalActionAsync<TaskResult> action, object arg)
        {
            List<HierarchicalActionResult<TaskResult>> results = new List<HierarchicalActionResult<TaskResult>>();

            try
            {
                // pre-order: a node is handled before its children, and children are awaited one
                // after another, never in parallel
                results.Add(await HierarchicalActionResult<TaskResult>.ApplyAsync(action, this, arg));

                // enumerates the live list, so an action that adds or removes children of a node
                // being visited makes the enumeration throw
                foreach (var child in Children)
                {
                    results.AddRange(await child.BubbleDownAsync(action, arg));
                }

            }
            catch (Exception ex)
            {
                log.Error(ex, "Error while Bubbeling down");
                throw new FrameworkException("Error while Bubbeling down", ex);
            }

            return results;

        }


        /// <summary>
        /// bubbles down the tree and applies a given function to all nodes
        /// </summary>
        /// <typeparam name="TActionResult"></typeparam>
        /// <param name="action"></param>
        /// <returns></returns>
        public IEnumerable<HierarchicalActionResult<TActionResult>> BubbleDown<TActionResult>(
            HierarchicalAction<TActionResult> action, object arg)
        {
            List<HierarchicalActionResult<TActionResult>> results = new List<HierarchicalActionResult<TActionResult>>();

            try
            {
                // pre-order, depth-first: for a root with children A and B, where A has child C,
                // results are root, A, C, B
                results.Add(HierarchicalActionResult<TActionResult>.Apply(action, this, arg));
                foreach (var child in Children)
                {
                    results.AddRange(child.BubbleDown(action, arg));
                }
            }
            catch (Exception ex)
            {
                log.Error(ex, "Error while bubbleling up sync");
                throw new FrameworkException("Error while bubbleling up sync");
            }

            return results;

        }

        /// <summary>
        /// bubbles down the tree and applies a given action to all nodes
        /// </summary>
        /// <typeparam name="TResult"></typeparam>
        /// <param name="action"></param>
        /// <returns></returns>
        public void BubbleDown(Action<HierarchicalObjectBase> action)
        {
            action(this);

            foreach (var child in Children)
            {
                child.BubbleDown(action);
            }
        }




        #endregion

        #region Equality
        /// <summary>
        /// nodes are equal when their IDs match ordinally, regardless of type or position in the
        /// tree; GetHashCode is not overridden to match
        /// </summary>
        public override bool Equals(object obj)
        {
            if (obj == null)
                return false;
            else if (obj is HierarchicalObjectBase)
                return Equals_ID((HierarchicalObjectBase)obj);
            else
                return base.Equals(obj);

        }

        public virtual bool Equals_ID(HierarchicalObjectBase other)
        {
            // case-sensitive comparison; two null IDs count as equal; a null other throws
            return string.CompareOrdinal(this.ID, other.ID) == 0;
        }

        bool IEquatable<HierarchicalObjectBase>.Equals(HierarchicalObjectBase other)
        {
            return this.Equals_ID(other);
        }
        #endregion

        #region IPathProvider
        /// <summary>
        /// by default the path segment is the ID, so a path built from PathParent links is the
        /// chain of IDs up to the root
        /// </summary>
        protected virtual string _GetPathSegment()
        {
            return ID;
        }

        public string GetPathSegment()
        {
            return _GetPathSegment();
        }

        public IPathProvider<string> PathParent()
        {
            return Parent;
        }
        #endregion
    }
}
