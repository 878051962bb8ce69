using System.Linq;
using Newtonsoft.Json.Linq;
using pelnevio.Common.Utilities.DataModel;
using Xunit;

namespace pelnevio.Common.Utilities.Tests
{
    public class RecordModelTests
    {
        /// <summary>
        /// PathHelper is static, so assigning it here sets it for every model that the test builds.
        /// </summary>
        public RecordModelTests() => ModelBase.PathHelper = pelnevio.todoService.Common.TodoServiceLocator.PathHelper;

        [Fact]
        public void ValuesAndSubObjectListsAreReadAndWrittenByPath()
        {
            // Each value in the input JSON is an object with "_v" and "_c" members.
            var model = new TodoObjectModel("{\"name\":{\"_v\":\"Meier\",\"_c\":null}}");

            Assert.Equal("Meier", model.GetValue<string>("name"));
            model["city"] = "Bonn";
            model.Comment("city", "laut Anruf");
            // AddSubObject returns the id of the new entry, and later paths put that id in
            // brackets to reach it.
            var id = model.AddSubObject("orders");
            model.SetValue($"orders[{id}].qty", 3);
            // The path leads into the new order, so this list is nested one level inside it.
            var line = model.AddSubObject($"orders[{id}].lines");

            // Building a new model from GetJSON shows that values, comments and lists all survive
            // the round trip.
            var reread = new TodoObjectModel(model.GetJSON());

            Assert.Equal("Meier", reread["name"]);
            Assert.Equal("Bonn", reread.GetValue<string>("city"));
            Assert.Equal("laut Anruf", reread.Comment("city"));
            Assert.Equal(new[] { id }, reread.SubObjects("orders").ToArray());
            Assert.Equal(3, reread.GetValue<int>($"orders[{id}].qty"));
            // The raw JSON keeps the nested entry's id under "_objectid" in the first element of
            // the first order's "lines" array.
            Assert.Equal(line, (string)JObject.Parse(model.GetJSON())["orders"][0]["lines"]?[0]["_objectid"]);
        }

        [Fact]
        public void RemovedSubObjectLeavesTheList()
        {
            var model = new TodoObjectModel();
            // Initial content can be passed as a JObject.
            var first = model.AddSubObject("contacts", JObject.Parse("{\"mail\":{\"_v\":\"a@b.de\",\"_c\":null}}"));
            var second = model.AddSubObject("contacts");

            model.RemoveSubObject($"contacts[{first}]");

            Assert.Equal(new[] { second }, model.SubObjects("contacts").ToArray());
            // Removal drops the entry's content from the JSON, not just its id from the list.
            Assert.DoesNotContain("a@b.de", model.GetJSON());
        }

        [Fact]
        public void SetJSONAndSubObjectsFromJsonReplaceWhatGetJSONReturns()
        {
            var model = new TodoObjectModel("{\"name\":{\"_v\":\"Meier\",\"_c\":null}}");
            Assert.Contains("Meier", model.GetJSON());

            // SetJSON replaces the content, so the old value no longer comes back.
            model.SetJSON("{\"name\":{\"_v\":\"Schulz\",\"_c\":null}}");

            Assert.Equal("Schulz", model["name"]);
            Assert.Contains("Schulz", model.GetJSON());

            model.SubObjectsFromJson("contacts", "[{\"_id\":\"k1\",\"mail\":{\"_v\":\"a@b.de\",\"_c\":null}}]");

            Assert.Contains("a@b.de", model.GetJSON());
        }
    }
}
