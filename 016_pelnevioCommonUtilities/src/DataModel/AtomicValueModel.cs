/*
 * Holds one field's value and comment and serializes them under the JSON keys _v and _c, which is
 * the layout ValueModel reads and writes. Both the constructor and FromValue leave Comment as an
 * empty string, so FromValue(null) gives the same result as a plain new instance.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace pelnevio.Common.Utilities.DataModel
{
    public class AtomicValueModel
    {
        private object _Value;
        private string _Comment;

        /// <summary>
        /// Built once at type load as {"_v":null,"_c":""}. Every caller of Empty gets this same
        /// JObject, so changing it changes what all later callers see.
        /// </summary>
        private static JObject _Empty = JObject.FromObject(new AtomicValueModel());

        public AtomicValueModel()
        {
            Value = null;
            Comment = "";
        }

        public static JObject Empty { get => _Empty; }

        [JsonProperty(PropertyName = "_v")]
        public object Value { get => _Value; set => _Value = value; }

        [JsonProperty(PropertyName = "_c")]
        public string Comment { get => _Comment; set => _Comment = value; }

        public static AtomicValueModel FromValue(object value)
        {
            if (value == null)
            {
                return new AtomicValueModel();
            }

            var model = new AtomicValueModel();
            model.Value = value;
            return model;
        }
    }
}
