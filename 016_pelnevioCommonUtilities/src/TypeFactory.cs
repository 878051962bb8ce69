/*
 * Creates instances by mapping a requested type to a registered implementation type: Register
 * stores the pair in a TypeRegister, and CreateNew looks it up, exactly or through an allowed base
 * type, and constructs the target.
 */
using System;
using System.Collections.Generic;

namespace pelnevio.Common.Utilities
{
    public abstract class TypeFactoryBase
    {
        protected TypeRegister<Type> _TypeRegister = new TypeRegister<Type>();

        public TypeFactoryBase() {}
        
        public void Register(Type sourceType, Type targetType, bool allowInheritance, params object[] staticParams)
        {
            _TypeRegister.Register(sourceType, targetType, allowInheritance, staticParams);
        }

        public int Count => _TypeRegister.Count;
    }

    public class TypeFactory<TTargetType> : TypeFactoryBase 
    {
        public TypeFactory() {}

        public TTargetType CreateNew(Type fromType, params object[] @params)
        {
            var vw = _TypeRegister.GetEntry(fromType);
            if (vw != null)
            {
                // The caller's @params pick the constructor; a missing match or a target not
                // castable to TTargetType throws.
                return (TTargetType)Activator.CreateInstance(vw.Value, @params);
            }
            else throw new System.Collections.Generic.KeyNotFoundException("Could not get TargetType");
        }
    }

}
