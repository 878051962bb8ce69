/*
 * Wraps an object array so it passes as one value, exposing its length and the same array.
 */
using System;

namespace Scripting {
    public class ParamArray {
        object[] _params = null;
        public ParamArray(object[] @params) {
            _params = @params;
        }

        public int Count {
            get {
                return _params.Length;
            }
        }

        public object[] Params {
            get {
                return _params;
            }
        }
    }
}
