/*
 * Forwards dynamic operations to a wrapped DynamicObject. GetMetaObject gives the runtime binder a
 * MetaObject for this instance, and the Try methods pass each binder call on to the wrapped
 * object, moving its out results into ref parameters. The string indexer uses Dynamitey's
 * Dynamic.InvokeGet and InvokeSet to get or set a member named by path on this same instance, so
 * those calls go through this class's own dynamic binding.
 */
using Dynamitey;
using System.Dynamic;
using System.Linq.Expressions;
using System.Runtime.CompilerServices;

namespace pelnevio.Common.Utilities
{
    public class DynamicPassthrough : IDynamicMetaObjectProvider
    {

        /// <summary>
        /// The object every Try method delegates to; it is set only in the constructor, and if it
        /// is null each delegation throws NullReferenceException.
        /// </summary>
        DynamicObject Passthrough;

        public DynamicPassthrough(DynamicObject passthrough)
        {
            this.Passthrough = passthrough;
        }

        public DynamicMetaObject GetMetaObject(Expression parameter)
        {
            return new MetaObject(parameter, this);
        }

        /// <summary>
        /// For example, this["Name"] performs a dynamic get of the member Name on this instance.
        /// </summary>
        public object this[string path]
        {
            get
            {
                return Dynamic.InvokeGet(this, path);
            }
            set
            {
                Dynamic.InvokeSet(this, path, value);
            }
        }

        /// <summary>
        /// The wrapped call's out value overwrites whatever the caller passed in through the ref
        /// parameter, even when the call returns false.
        /// </summary>
        public bool TryGetMember(GetMemberBinder binder, ref object result) { return Passthrough.TryGetMember(binder, out result); }

        public bool TrySetMember(SetMemberBinder binder, object value) { return Passthrough.TrySetMember(binder, value); }

        public bool TryInvokeMember(InvokeMemberBinder binder, object[] args, ref object result) { return Passthrough.TryInvokeMember(binder, args, out result); }

        public bool TryConvert(ConvertBinder binder, ref object result) { return Passthrough.TryConvert(binder, out result); }

        public bool TryInvoke(InvokeBinder binder, object[] args, ref object result) { return Passthrough.TryInvoke(binder, args, out result); }

        public bool TryBinaryOperation(BinaryOperationBinder binder, object arg, ref object result) { return Passthrough.TryBinaryOperation(binder, arg, out result); }

        public bool TryUnaryOperation(UnaryOperationBinder binder, ref object result) { return Passthrough.TryUnaryOperation(binder, out result); }

        public bool TryGetIndex(GetIndexBinder binder, object[] indexes, ref object result) { return Passthrough.TryGetIndex(binder, indexes, out result); }

        public bool TrySetIndex(SetIndexBinder binder, object[] indexes, object value) { return Passthrough.TrySetIndex(binder, indexes, value); }
    }


}
