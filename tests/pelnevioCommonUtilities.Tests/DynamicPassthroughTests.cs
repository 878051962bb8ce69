/*
 * Checks that DynamicPassthrough forwards dynamic member reads and writes, and reads and writes
 * through its string indexer, to a wrapped DynamicObject. Bag keeps every member in a dictionary,
 * so the test can look at what actually arrived.
 */
using System.Collections.Generic;
using System.Dynamic;
using Microsoft.CSharp.RuntimeBinder;
using Xunit;

namespace pelnevio.Common.Utilities.Tests
{
    public class DynamicPassthroughTests
    {
        private class Bag : DynamicObject
        {
            public readonly Dictionary<string, object> Values = new Dictionary<string, object>();

            /// <summary>
            /// Returning false for a name that is not in Values lets the read of Missing at the end
            /// fail with RuntimeBinderException.
            /// </summary>
            public override bool TryGetMember(GetMemberBinder binder, out object result) => Values.TryGetValue(binder.Name, out result);

            public override bool TrySetMember(SetMemberBinder binder, object value)
            {
                Values[binder.Name] = value;
                return true;
            }
        }

        [Fact]
        public void MembersAndNamedIndexerReachTheWrappedObject()
        {
            var bag = new Bag();
            dynamic passthrough = new DynamicPassthrough(bag);

            passthrough.Name = "Meier";
            // This second wrapper over the same bag shows that the values live in the bag and not
            // in a wrapper: Name, written through passthrough, is read back through byName.
            var byName = new DynamicPassthrough(bag);
            byName["City"] = "Bonn";

            Assert.Equal("Meier", (string)passthrough.Name);
            Assert.Equal("Meier", byName["Name"]);
            Assert.Equal("Bonn", bag.Values["City"]);
            Assert.Throws<RuntimeBinderException>(() => (object)passthrough.Missing);
        }
    }
}
