/*
 * Wraps a DynamicObject and forwards each dynamic operation (member access, invocation, indexing,
 * conversion, operators) to it, raising PropertyChanged when a member set succeeds. Assigning a
 * list of wrappers to a member named "ReactiveChildren" makes this wrapper their parent. A change
 * on a child then raises PropertyChanged on each ancestor for every name in that ancestor's
 * reactive member list, climbing through React and ReactParents. Subscription to PropertyChanged
 * is lock-free.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Dynamic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading;
using pelnevio.Common.Logging;
using Microsoft.CSharp.RuntimeBinder;
using Microsoft.VisualBasic.CompilerServices;
using NLog;

namespace pelnevio.Common.Utilities {
    public partial class ObservableObjectWrapper : DynamicObject, INotifyPropertyChanged {
        /// <summary>
        /// The logger is created once for the type, before first use.
        /// </summary>
        static ObservableObjectWrapper() {
            log = new LogService(LogManager.GetCurrentClassLogger());
        }

        /// <summary>
        /// _ReactiveMembers stays null here, so React raises nothing for this wrapper itself but
        /// still passes the change up to its parents.
        /// </summary>
        public ObservableObjectWrapper(DynamicObject SourceObject) {
            _ReactiveParents = new();
            _ReactiveChildren = new();
            _SourceObject = SourceObject;
        }

        /// <summary>
        /// Each entry is turned into a string with Conversions.ToString; Cast and Select are
        /// deferred, so the passed list is read again on each React and later changes to it are
        /// seen.
        /// </summary>
        public ObservableObjectWrapper(DynamicObject SourceObject, IList reactiveMembers) : this(SourceObject) {
            _ReactiveMembers = reactiveMembers.Cast<object>().Select(s => Conversions.ToString(s));
        }

        /// <summary>
        /// No duplicate check: a parent added twice reacts twice per change.
        /// </summary>
        public void AddParent(ObservableObjectWrapper parent) {
            _ReactiveParents.Add(parent);
        }

        public override IEnumerable<string> GetDynamicMemberNames() {
            return _SourceObject.GetDynamicMemberNames();
        }

        public override bool TryBinaryOperation(BinaryOperationBinder binder, object arg, out object result) {
            return _SourceObject.TryBinaryOperation(binder, RuntimeHelpers.GetObjectValue(arg), out result);
        }

        public override bool TryConvert(ConvertBinder binder, out object result) {
            return _SourceObject.TryConvert(binder, out result);
        }

        public override bool TryCreateInstance(CreateInstanceBinder binder, object[] args, out object result) {
            return _SourceObject.TryCreateInstance(binder, args, out result);
        }

        public override bool TryGetMember(GetMemberBinder binder, out object result) {
            var Value = default(object);
            var GetMemberBool = _SourceObject.TryGetMember(binder, out Value);
            result = RuntimeHelpers.GetObjectValue(Value);
            return GetMemberBool;
        }

        public override bool TrySetMember(SetMemberBinder binder, object value) {
            bool TrySetMember;

            if (binder.Name == "ReactiveChildren") {
                // The value must be an IList whose items are all ObservableObjectWrapper,
                // otherwise ToList throws an InvalidCastException. The assignment itself is still
                // forwarded to the source object below.
                _ReactiveChildren = ((IList)value).Cast<object>().Select(s => (ObservableObjectWrapper)s).ToList();
                foreach (var child in _ReactiveChildren) {
                    child.AddParent(this);
                }
            }

            // PropertyChanged is raised only when the source object accepted the value; on failure
            // false is returned and nothing is raised.
            if (_SourceObject.TrySetMember(binder, RuntimeHelpers.GetObjectValue(value))) {
                RaisePropertyChanged(binder.Name);
                TrySetMember = true;
            }
            else {
                TrySetMember = false;
            }

            return TrySetMember;
        }

        public event PropertyChangedEventHandler PropertyChanged {
            add {
                var handler = PropertyChangedEvent;
                PropertyChangedEventHandler attemptedHandler;
                // Compare-exchange loop: if another thread replaced the delegate between the read
                // and the swap, the loop retries with the newer delegate, so no subscription is
                // lost.
                do {
                    attemptedHandler = handler;
                    var newHandler = (PropertyChangedEventHandler)Delegate.Combine(attemptedHandler, value);
                    handler = Interlocked.CompareExchange(ref PropertyChangedEvent, newHandler, attemptedHandler);
                } while (handler != attemptedHandler);
            }

            remove {
                var handler = PropertyChangedEvent;
                PropertyChangedEventHandler attemptedHandler;
                do {
                    attemptedHandler = handler;
                    var newHandler =
                        (PropertyChangedEventHandler)Delegate.Remove(attemptedHandler, value);
                    handler = Interlocked.CompareExchange(ref PropertyChangedEvent, newHandler, attemptedHandler);
                } while (handler != attemptedHandler);
            }
        }

        /// <summary>
        /// Example: a child changes and its parent P has reactive members "Total" and "Count"; P
        /// raises Total, then Count, then calls React on its own parents.
        /// </summary>
        void React() {
            if (_ReactiveMembers != null) {
                foreach (var MemberName in _ReactiveMembers) {
                    // The handler is read again for each name, and the local copy keeps a
                    // concurrent unsubscribe from nulling it between the check and the call.
                    var PropertyChangedEventHandlerLocal = PropertyChangedEvent;
                    if (PropertyChangedEventHandlerLocal != null)
                        PropertyChangedEventHandlerLocal(this, new PropertyChangedEventArgs(MemberName));
                }
            }

            ReactParents();
        }

        void ReactParents() {
            if (_ReactiveParents != null) {
                foreach (var parent in _ReactiveParents) {
                    parent.React();
                }
            }
        }

        public void RaisePropertyChanged(string PropertyName) {
            // Copied to a local so the null check and the call see the same delegate.
            var handler = PropertyChangedEvent;
            if (handler != null) {
                handler(this, new PropertyChangedEventArgs(PropertyName));
            }

            // Runs even with no subscribers, so parents are notified either way.
            React();
        }

        public override bool TryDeleteMember(DeleteMemberBinder binder) {
            return _SourceObject.TryDeleteMember(binder);
        }

        public override bool TryInvokeMember(InvokeMemberBinder binder, object[] args, out object result) {
            return _SourceObject.TryInvokeMember(binder, args, out result);
        }

        public override bool TryInvoke(InvokeBinder binder, object[] args, out object result) {
            return _SourceObject.TryInvoke(binder, args, out result);
        }

        public override bool TryUnaryOperation(UnaryOperationBinder binder, out object result) {
            return _SourceObject.TryUnaryOperation(binder, out result);
        }

        public override bool TryGetIndex(GetIndexBinder binder, object[] indexes, out object result) {
            return _SourceObject.TryGetIndex(binder, indexes, out result);
        }

        public override bool TrySetIndex(SetIndexBinder binder, object[] indexes, object value) {
            return _SourceObject.TrySetIndex(binder, indexes, RuntimeHelpers.GetObjectValue(value));
        }

        public override bool TryDeleteIndex(DeleteIndexBinder binder, object[] indexes) {
            return _SourceObject.TryDeleteIndex(binder, indexes);
        }

        /// <summary>
        /// Reads through this wrapper, so the get goes to TryGetMember; any exception yields false
        /// and leaves value unchanged.
        /// </summary>
        public bool TryGetDynamicMemberValue(string member, ref object value) {
            try {
                value = RuntimeHelpers.GetObjectValue(GetDynamicMember(this, member));
                return true;
            }
            catch (Exception ex) {
                // These calls set and then clear the Visual Basic error state for the caught
                // exception.
                ProjectData.SetProjectError(ex);

                {
                    ProjectData.ClearProjectError();
                    return false;
                }
            }
        }

        /// <summary>
        /// Builds a new C# call site on each call, binding a member get like obj.memberName on a
        /// dynamic value; a null obj throws at obj.GetType().
        /// </summary>
        public static object GetDynamicMember(object obj, string memberName) {
            var callSite = CallSite<Func<CallSite, object, object>>.Create(
                Binder.GetMember(CSharpBinderFlags.None, memberName, obj.GetType(),
                    new[] { CSharpArgumentInfo.Create(CSharpArgumentInfoFlags.None, null) }));
            return callSite.Target(callSite, RuntimeHelpers.GetObjectValue(obj));
        }
    }
}
