/*
 * Base for model nodes backed by a Newtonsoft JToken. The node is built from a token or from a
 * JSON string, then parsed by the subclass's ParseToken, and GetToken returns the held token
 * unless a subclass overrides it.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace pelnevio.Common.Utilities.DataModel
{
    public abstract class ModelBase<JData> : ModelBase where JData : JToken
    {
        private JData _DataToken;

        public abstract void ParseToken();

        protected internal JData DataToken => _DataToken;

        /// <summary>
        /// ParseToken runs from this base constructor, before the derived constructor body, so
        /// overrides see fields set in that body still unassigned.
        /// </summary>
        public ModelBase(JData data)
        {
            _DataToken = data;
            ParseToken();
        }

        public ModelBase(string json)
        {
            _DataToken = JsonConvert.DeserializeObject<JData>(json);
            ParseToken();
        }

        protected internal virtual JToken GetToken(GetTokenOptions options = null) =>
            DataToken;
    }
}
