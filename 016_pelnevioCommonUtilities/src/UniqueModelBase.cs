/*
 * Gives each model a key that is created on first read by the overridable _ProduceUniqueKey, which
 * makes a new GUID string by default, and then cached.
 */
using pelnevio.Common.Utilities.Interfaces;
using Microsoft.VisualBasic.CompilerServices;
using System;

namespace pelnevio.Common.Utilities
{
    public class UniqueModelBase : IUniqueModel
    {
        public UniqueModelBase()
        {
            _UniqueModelKey = "";
        }

        // this can be externally provided
        protected virtual string _ProduceUniqueKey()
        {
            var guid = Guid.NewGuid();
            return guid.ToString();
        }

        private string _UniqueModelKey;
        public string UniqueModelKey
        {
            get
            {
                // If an override returns an empty string, a new key is made again on the next
                // read.
                if (Operators.CompareString(_UniqueModelKey, "", false) == 0)
                    _UniqueModelKey = _ProduceUniqueKey();
                return _UniqueModelKey;
            }
        }

    }
}
