/*
 * Boxes an int in a mutable object that holders can share and change.
 */
namespace Scripting {
    public class NetWrappers {
        public class Int {
            public Int(int value) {
                Value = value;
            }

            public int Value { get; set; }
        }
    }
}
