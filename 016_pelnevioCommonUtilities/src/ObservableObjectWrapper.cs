/*
 * Wraps a DynamicObject so that dynamic member reads, operators, conversions, invocations and
 * indexing are passed straight to the source object, while member sets also raise PropertyChanged.
 * Wrappers form a tree: assigning a list to a member named "ReactiveChildren" stores those
 * children and registers this wrapper as each child's parent. After a successful set, the wrapper
 * notifies its own changed name, then every name in its reactive-member list, then asks each
 * parent to notify its list, so a change bubbles up through all ancestors.
 */
using System;
using System.ComponentModel;
using System.Dynamic;
using System.Collections.Generic;
using System.Linq;
using pelnevio.Common.Logging;

namespace pelnevio.Common.Utilities
{
    public partial class ObservableObjectWrapper : DynamicObject, INotifyPropertyChanged
    {
        private static LogService log;
        private List<ObservableObjectWrapper> _ReactiveParents;
        private List<ObservableObjectWrapper> _ReactiveChildren;
        private DynamicObject _SourceObject;
        /// <summary>
        /// Stays null unless the two-argument constructor is used, in which case React raises
        /// nothing for this wrapper itself.
        /// </summary>
        private IEnumerable<string> _ReactiveMembers;

        static ObservableObjectWrapper()
        {
            // One logger is shared by every instance because it is created in the static
            // constructor.
            log = new LogService(NLog.LogManager.GetCurrentClassLogger());
        }

        public ObservableObjectWrapper(DynamicObject SourceObject)
        {
            _ReactiveParents = new List<ObservableObjectWrapper>();
            _ReactiveChildren = new List<ObservableObjectWrapper>();
            _SourceObject = SourceObject;
        }
        public ObservableObjectWrapper(DynamicObject SourceObject, System.Collections.IList reactiveMembers) : this(SourceObject)
        {
            // Cast and Select are deferred, so the passed list is re-enumerated and converted to
            // strings on every React, and later edits to that list are seen.
            _ReactiveMembers = reactiveMembers.Cast<object>().Select(member => Microsoft.VisualBasic.CompilerServices.Conversions.ToString(member));
        }

        public void AddParent(ObservableObjectWrapper parent)
        {
            // No duplicate check is made, so a parent added twice reacts twice per change.
            _ReactiveParents.Add(parent);
        }

        public override IEnumerable<string> GetDynamicMemberNames()
        {
            return _SourceObject.GetDynamicMemberNames();
        }
        public override bool TryBinaryOperation(BinaryOperationBinder binder, object arg, out object result)
        {
            return _SourceObject.TryBinaryOperation(binder, arg, out result);
        }
        public override bool TryConvert(ConvertBinder binder, out object result)
        {
            return _SourceObject.TryConvert(binder, out result);
        }
        public override bool TryCreateInstance(CreateInstanceBinder binder, object[] args, out object result)
        {
            return _SourceObject.TryCreateInstance(binder, args, out result);
        }
        public override bool TryGetMember(GetMemberBinder binder, out object result)
        {
            return _SourceObject.TryGetMember(binder, out result);
        }
        public override bool TrySetMember(SetMemberBinder binder, object value)
        {
            // The value must be an IList whose elements are all ObservableObjectWrapper, otherwise
            // Cast throws before the source is updated.
            if (binder.Name == "ReactiveChildren")
            {
                // only add reactive children when they're set to make sure that they're in
                // a child property.
                _ReactiveChildren = ((System.Collections.IList)value).Cast<ObservableObjectWrapper>().ToList();
                foreach (var child in _ReactiveChildren)
                    child.AddParent(this);
            }

            // Notifications are raised only when the source accepts the set, and returning false
            // lets the dynamic binder report the failure.
            if (_SourceObject.TrySetMember(binder, value))
            {
                // need to use the source object because it has all the correct logic for property changed and such
                RaisePropertyChanged(binder.Name);
                return true;
            }
            else
                return false;
        }
        public event PropertyChangedEventHandler PropertyChanged;
        /// <summary>
        /// Raises only the configured reactive member names, not the name that changed, then
        /// recurses upward so each ancestor does the same.
        /// </summary>
        private void React()
        {
            if (_ReactiveMembers != null)
            {
                foreach (var member in _ReactiveMembers)
                    PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(member));
            }
            ReactParents();
        }

        private void ReactParents()
        {
            if (_ReactiveParents != null)
            {
                foreach (var parent in _ReactiveParents)
                    parent.React();
            }
        }

        /// <summary>
        /// Example: setting Name on a child raises "Name" on the child, then the child's reactive
        /// names, then the parent's reactive names, then the grandparent's.
        /// </summary>
        public void RaisePropertyChanged(string PropertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(PropertyName));
            React();
        }
        public override bool TryDeleteMember(DeleteMemberBinder binder)
        {
            return _SourceObject.TryDeleteMember(binder);
        }
        public override bool TryInvokeMember(InvokeMemberBinder binder, object[] args, out object result)
        {
            return _SourceObject.TryInvokeMember(binder, args, out result);
        }
        public override bool TryInvoke(InvokeBinder binder, object[] args, out object result)
        {
            return _SourceObject.TryInvoke(binder, args, out result);
        }
        public override bool TryUnaryOperation(UnaryOperationBinder binder, out object result)
        {
            return _SourceObject.TryUnaryOperation(binder, out result);
        }
        public override bool TryGetIndex(GetIndexBinder binder, object[] indexes, out object result)
        {
            return _SourceObject.TryGetIndex(binder, indexes, out result);
        }
        public override bool TrySetIndex(SetIndexBinder binder, object[] indexes, object value)
        {
            return _SourceObject.TrySetIndex(binder, indexes, value);
        }
        public override bool TryDeleteIndex(DeleteIndexBinder binder, object[] indexes)
        {
            return _SourceObject.TryDeleteIndex(binder, indexes);
        }

        /// <summary>
        /// Any exception from the lookup, such as a binder error for a missing member, becomes
        /// false with a null value.
        /// </summary>
        public bool TryGetDynamicMemberValue(string member, out object value)
        {
            try
            {
                value = GetDynamicMember(this, member);
                return true;
            }
            catch (Exception ex)
            {
                value = null;
                return false;
            }
        }
        public static object GetDynamicMember(object obj, string memberName)
        {
            // The binder uses the object's runtime type as its context and one argument info for
            // the receiver, matching a plain obj.member read.
            var binder = Microsoft.CSharp.RuntimeBinder.Binder.GetMember(Microsoft.CSharp.RuntimeBinder.CSharpBinderFlags.None, memberName, obj.GetType(), new[] { Microsoft.CSharp.RuntimeBinder.CSharpArgumentInfo.Create(Microsoft.CSharp.RuntimeBinder.CSharpArgumentInfoFlags.None, null) });
            var callsite = System.Runtime.CompilerServices.CallSite<Func<System.Runtime.CompilerServices.CallSite, object, object>>.Create(binder);
            // Invoking Target runs the binding, which for a DynamicObject such as this wrapper
            // goes through TryGetMember.
            return callsite.Target(callsite, obj);
        }
    }
}
