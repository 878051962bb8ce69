/*
 * Turns each dynamic operation on a DynamicPassthrough into an expression tree that calls the
 * owner's matching public Try method with the binder, the operation's arguments boxed to object,
 * and a result slot. A conditional returns that result when the method returns true, and the
 * binder's fallback otherwise. Each binding is restricted to the owner's runtime type plus the
 * fallback's restrictions.
 */
using System;
using System.Dynamic;
using System.Linq;
using System.Linq.Expressions;

namespace pelnevio.Common.Utilities
{
    /// <summary>
    /// Binds the dynamic operations on a DynamicPassthrough to its public Try methods. When a
    /// Try method returns false, the binder's own binding (a real member or the binder's error)
    /// is used instead, as DynamicObject does.
    /// </summary>
    internal sealed class MetaObject : DynamicMetaObject
    {
        /// <summary>
        /// The base constructor takes owner as this meta-object's Value, so LimitType is the
        /// owner's runtime type, which SelfRestrictions then uses.
        /// </summary>
        public MetaObject(Expression parameter, DynamicPassthrough owner)
            : base(parameter, BindingRestrictions.Empty, owner)
        {
        }

        public override DynamicMetaObject BindGetMember(GetMemberBinder binder)
        {
            // The fallback expression is built first but sits only in the false branch of the
            // conditional, so it runs only when TryGetMember returns false.
            return CallWithResult(nameof(DynamicPassthrough.TryGetMember), binder, NoArgs, binder.FallbackGetMember(this));
        }

        public override DynamicMetaObject BindSetMember(SetMemberBinder binder, DynamicMetaObject value)
        {
            // The value goes to CallWithValue separately, so it is evaluated once and serves both
            // as the Try argument and as the result.
            return CallWithValue(nameof(DynamicPassthrough.TrySetMember), binder, NoArgs, value, binder.FallbackSetMember(this, value));
        }

        public override DynamicMetaObject BindInvokeMember(InvokeMemberBinder binder, DynamicMetaObject[] args)
        {
            // All call arguments are packed into one object[] expression, so TryInvokeMember
            // receives them as a single array after the binder.
            return CallWithResult(nameof(DynamicPassthrough.TryInvokeMember), binder, new[] { ArgArray(args) }, binder.FallbackInvokeMember(this, args));
        }

        public override DynamicMetaObject BindConvert(ConvertBinder binder)
        {
            return CallWithResult(nameof(DynamicPassthrough.TryConvert), binder, NoArgs, binder.FallbackConvert(this));
        }

        public override DynamicMetaObject BindInvoke(InvokeBinder binder, DynamicMetaObject[] args)
        {
            return CallWithResult(nameof(DynamicPassthrough.TryInvoke), binder, new[] { ArgArray(args) }, binder.FallbackInvoke(this, args));
        }

        public override DynamicMetaObject BindBinaryOperation(BinaryOperationBinder binder, DynamicMetaObject arg)
        {
            // A binary operation has exactly one operand besides the owner, so it is passed as one
            // boxed object instead of an array.
            return CallWithResult(nameof(DynamicPassthrough.TryBinaryOperation), binder, new[] { AsObject(arg.Expression) }, binder.FallbackBinaryOperation(this, arg));
        }

        public override DynamicMetaObject BindUnaryOperation(UnaryOperationBinder binder)
        {
            return CallWithResult(nameof(DynamicPassthrough.TryUnaryOperation), binder, NoArgs, binder.FallbackUnaryOperation(this));
        }

        public override DynamicMetaObject BindGetIndex(GetIndexBinder binder, DynamicMetaObject[] indexes)
        {
            return CallWithResult(nameof(DynamicPassthrough.TryGetIndex), binder, new[] { ArgArray(indexes) }, binder.FallbackGetIndex(this, indexes));
        }

        public override DynamicMetaObject BindSetIndex(SetIndexBinder binder, DynamicMetaObject[] indexes, DynamicMetaObject value)
        {
            return CallWithValue(nameof(DynamicPassthrough.TrySetIndex), binder, new[] { ArgArray(indexes) }, value, binder.FallbackSetIndex(this, indexes, value));
        }

        private static readonly Expression[] NoArgs = new Expression[0];

        private static Expression AsObject(Expression e)
        {
            // Value types must be boxed to fit an object parameter: an int argument x becomes
            // Convert(x, object), while an object-typed argument stays as it is.
            return e.Type == typeof(object) ? e : Expression.Convert(e, typeof(object));
        }

        private static Expression ArgArray(DynamicMetaObject[] args)
        {
            return Expression.NewArrayInit(typeof(object), args.Select(a => AsObject(a.Expression)));
        }

        private static Expression AsType(Expression e, Type type)
        {
            // With a void return type, Expression.Condition accepts branches of different types,
            // so no conversion is added. Otherwise the object result is converted to the binder's
            // return type, for example to int for a conversion to int.
            if (e.Type == type || type == typeof(void))
                return e;
            return Expression.Convert(e, type);
        }

        /// <summary>
        /// The call site's expression may have any static type, so it is cast to DynamicPassthrough
        /// before the Try method is called on it.
        /// </summary>
        private Expression Self => Expression.Convert(Expression, typeof(DynamicPassthrough));

        private BindingRestrictions SelfRestrictions =>
            BindingRestrictions.GetTypeRestriction(Expression, LimitType);

        /// <summary>
        /// owner.TryX(binder, args..., ref result) ? result : fallback
        /// </summary>
        private DynamicMetaObject CallWithResult(string methodName, DynamicMetaObjectBinder binder, Expression[] args, DynamicMetaObject fallback)
        {
            var result = Expression.Parameter(typeof(object), "result");
            // The order is binder, the operation's arguments, then result, and it must match the
            // Try method's parameters. A by-ref last parameter writes into result.
            var callArgs = new Expression[] { Expression.Constant(binder) }.Concat(args).Concat(new Expression[] { result });
            var call = Expression.Call(Self, typeof(DynamicPassthrough).GetMethod(methodName), callArgs);
            var body = Expression.Block(
                new[] { result },
                Expression.Condition(call, AsType(result, binder.ReturnType), AsType(fallback.Expression, binder.ReturnType), binder.ReturnType));
            return new DynamicMetaObject(body, SelfRestrictions.Merge(fallback.Restrictions));
        }

        /// <summary>
        /// owner.TryX(binder, args..., value) ? value : fallback
        /// </summary>
        private DynamicMetaObject CallWithValue(string methodName, DynamicMetaObjectBinder binder, Expression[] args, DynamicMetaObject value, DynamicMetaObject fallback)
        {
            var stored = Expression.Parameter(typeof(object), "value");
            var callArgs = new Expression[] { Expression.Constant(binder) }.Concat(args).Concat(new Expression[] { stored });
            var call = Expression.Call(Self, typeof(DynamicPassthrough).GetMethod(methodName), callArgs);
            var body = Expression.Block(
                new[] { stored },
                Expression.Assign(stored, AsObject(value.Expression)),
                Expression.Condition(call, AsType(stored, binder.ReturnType), AsType(fallback.Expression, binder.ReturnType), binder.ReturnType));
            return new DynamicMetaObject(body, SelfRestrictions.Merge(fallback.Restrictions));
        }
    }
}
