using pelnevio.Common.Logging;
using pelnevio.Common.Utilities.DataModel.Exceptions;
using Microsoft.VisualBasic.CompilerServices;
using NLog;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;

namespace pelnevio.Common.Utilities.DataModel
{
    public class ValueModel : ModelBase<JObject>
    {
        private string _FieldID;

        private static readonly LogService log = new LogService(NLog.LogManager.GetCurrentClassLogger());

        /// <summary>
        /// The AtomicValueModel is serialized at once, and later changes happen only in the held
        /// JObject.
        /// </summary>
        public ValueModel(AtomicValueModel valuedata, string fieldID, ObjectModel parent) : base(JObject.FromObject(valuedata))
        {
            _FieldID = fieldID;
            Parent = parent;
        }

        public ValueModel(string fieldID, ObjectModel parent) : this(new AtomicValueModel(), fieldID, parent)
        {
        }

        public override void ParseToken()
        {
        }

        protected override string _GetID() => _FieldID;

        internal T GetValue<T>() => ValueToken.ToObject<T>();

        /// <summary>
        /// True when there is no token, no _v entry, or a JSON null value.
        /// </summary>
        public bool IsNull =>
            DataToken != null && ValueToken != null ? ValueToken.Type == JTokenType.Null : true;

        private JToken ValueToken { get => DataToken["_v"]; set => DataToken["_v"] = value; }


        private JToken CommentToken { get => DataToken["_c"]; set => DataToken["_c"] = value; }

        /// <summary>
        /// Reports a difference when the current value differs, and also when reading it as T
        /// throws. A type mismatch therefore always leads to an overwrite.
        /// </summary>
        private bool TryCheckIfDifferent<T>(T newValue)
        {
            try
            {
                T currentVal = this.GetValue<T>();
                return !currentVal.Equals(newValue);
            }
            catch (Exception ex)
            {
                log.Error(ex, "Error while Checking for different");
            }

            return true;
        }

        internal bool SetValueFromJson(string json)
        {
            try
            {
                // Any JSON, including an object or array, replaces the value. A parse error is
                // logged and returns false with the old value kept.
                ValueToken = JsonConvert.DeserializeObject<JToken>(json);
            }
            catch (Exception ex)
            {
                log.Error(ex, "Error while setting new Value from JSON String");
                return false;
            }

            return true;
        }

        internal bool SetNull()
        {
            // Whether the entry ends up as C# null or as a JSON null, IsNull reports true
            // afterwards.
            ValueToken = null;
            return true;
        }

        internal bool SetValue<T>(T value)
        {
            try
            {
                // Writes only when the field is empty or the value differs. With _v holding 5,
                // SetValue(5) reads 5 back, finds it equal and returns false without writing,
                // while SetValue(6) writes and returns true. Serialization failures are logged and
                // return false.
                if ((IsNull || this.TryCheckIfDifferent(value)))
                {
                    ValueToken = JToken.FromObject(value);
                    return true;
                }
            }
            catch (Exception ex)
            {
                log.Error(ex, "Error while setting new ValueToken");
            }

            return false;
        }

        internal string GetComment()
        {
            // A JSON null comment reads as an empty string.
            return CommentToken.Type == JTokenType.Null ? "" : CommentToken.ToObject<string>();
        }

        internal bool SetComment(string value)
        {
            if (!string.Equals(GetComment(), value ?? "", StringComparison.Ordinal))
            {
                // Null is stored as an explicit JSON null, which GetComment reads back as empty.
                CommentToken = value == null ? JValue.CreateNull() : JToken.FromObject(value);
                return true;
            }

            return false;
        }

        /// <summary>
        /// ValueOnly yields just the _v token; otherwise the whole value-and-comment object is
        /// returned.
        /// </summary>
        protected internal override JToken GetToken(GetTokenOptions options = null) =>
            options != null && options.ValueOnly ? ValueToken : base.GetToken(options);
    }
}
