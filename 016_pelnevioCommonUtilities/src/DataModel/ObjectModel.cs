/*
 * Represents a JSON object as a node in a model tree. ParseToken splits the underlying JObject
 * into value fields and sub-object arrays, the Create and Inject methods add new ones, and
 * GetToken rebuilds a new JObject from them. Each object carries a generated identifier under
 * OBJECTIDKEY, which serves as both its ID and its path segment. Fields and sub-object collections
 * live in separate, lazily created dictionaries, and those dictionaries, not the raw token, decide
 * what gets serialized.
 */
using System;
using System.Collections.Generic;

namespace pelnevio.Common.Utilities.DataModel
{
    public class ObjectModel : ModelBase<Newtonsoft.Json.Linq.JObject>
    {
        // Object ID Key
        public const string OBJECTIDKEY = "_objectid";

        #region Constructors
        public ObjectModel(string jsonString) : base(jsonString)
        {

        }

        public ObjectModel(Newtonsoft.Json.Linq.JObject token) : base(token)
        {

        }

        /// <summary>
        /// Used for objects that live inside an array model; the constructor attaches the object to
        /// that owner.
        /// </summary>
        public ObjectModel(Newtonsoft.Json.Linq.JObject token, SubObjectArrayModel parent) : base(token)
        {
            this.Parent = parent;
        }
        #endregion

        #region public accessors
        /// <summary>
        /// Reading the ID can change the token: a missing key gets a new GUID string, which fixes
        /// the ID for later reads and for GetToken.
        /// </summary>
        public String ObjectID
        {
            get
            {

                if (!DataToken.ContainsKey(OBJECTIDKEY))
                {
                    DataToken.Add(OBJECTIDKEY, Guid.NewGuid().ToString());
                }
                return DataToken.Value<string>(OBJECTIDKEY);
            }

        }
        #endregion

        #region token parsing
        /// <summary>
        /// Only array and object properties are picked up. Primitive properties are ignored and so
        /// are dropped by GetToken, which emits only the ID, the fields and the collections.
        /// </summary>
        public override void ParseToken()
        {
            if (DataToken.HasValues)
                foreach (KeyValuePair<string, Newtonsoft.Json.Linq.JToken> p in DataToken)
                {
                    String sKey = p.Key;

                    Newtonsoft.Json.Linq.JToken tokValue = p.Value;

                    if (sKey != OBJECTIDKEY)
                        if (tokValue.Type == Newtonsoft.Json.Linq.JTokenType.Array)
                        {
                            this.AddSubObject(sKey, tokValue);
                        }
                        else if (tokValue.Type == Newtonsoft.Json.Linq.JTokenType.Object)
                        {
                            this.AddField(sKey, tokValue);
                        }

                }
        }

        /// <summary>
        /// Writes an empty atomic value into the token and then parses it back, so the field and
        /// the token agree; an existing field with the same id is replaced.
        /// </summary>
        public ValueModel CreateField(string id)
        {
            this.DataToken[id] = Newtonsoft.Json.Linq.JObject.FromObject(AtomicValueModel.Empty);
            return AddField(id, DataToken[id]);
        }

        public ValueModel CreateField(string id, object value)
        {
            this.DataToken[id] = Newtonsoft.Json.Linq.JObject.FromObject(AtomicValueModel.FromValue(value));
            return AddField(id, DataToken[id]);
        }

        public void CreateFields(KeyValueList<string, object> fields)
        {

            foreach (var kvp in fields)
            {
                CreateField(kvp.Key, kvp.Value);
            }
        }

        /// <summary>
        /// Replaces any collection stored under ID without writing the array into DataToken; the
        /// data reaches output only through GetToken.
        /// </summary>
        public SubObjectArrayModel InjectSubObjects(string ID, Newtonsoft.Json.Linq.JArray data)
        {
            SubObjectCollections[ID] = new SubObjectArrayModel(data, ID, this);
            return SubObjectCollections[ID];
        }

        public SubObjectArrayModel CreateSubObjects(string ID)
        {
            SubObjectCollections[ID] = new SubObjectArrayModel(new Newtonsoft.Json.Linq.JArray(), ID, this);
            return SubObjectCollections[ID];
        }

        #endregion

        #region private helpers

        /// <summary>
        /// Returns null and registers nothing when the token deserializes to null.
        /// </summary>
        private ValueModel AddField(string id, Newtonsoft.Json.Linq.JToken token)
        {
            var data = token.ToObject<AtomicValueModel>();
            if (data != null)
            {
                this.Fields[id] = new ValueModel(data, id, this);
                return this.Fields[id];
            }

            return null;
        }

        private void AddSubObject(string id, Newtonsoft.Json.Linq.JToken token)
        {
            this.SubObjectCollections[id] = new SubObjectArrayModel((Newtonsoft.Json.Linq.JArray)token, id, this);
            
        }
        #endregion

        #region private storage

        Dictionary<string, ValueModel> _Fields;
        private Dictionary<string, ValueModel> Fields
        {
            get
            {
                if (_Fields == null)
                    _Fields = new Dictionary<string, ValueModel>();
                return _Fields;
            }
        }

        Dictionary<string, SubObjectArrayModel> _SubObjectCollections;
        private Dictionary<string, SubObjectArrayModel> SubObjectCollections
        {
            get
            {
                if (_SubObjectCollections == null)
                    _SubObjectCollections = new Dictionary<string, SubObjectArrayModel>();
                return _SubObjectCollections;
            }
        }
        #endregion


        protected override string _GetID()
        {
            return ObjectID;
        }

        /// <summary>
        /// Keys are added in the order ID, fields, then collections; JObject.Add throws if a field
        /// and a collection share a name.
        /// </summary>
        protected internal override Newtonsoft.Json.Linq.JToken GetToken(GetTokenOptions options = null)
        {
            Newtonsoft.Json.Linq.JObject ret = new Newtonsoft.Json.Linq.JObject();

            ret.Add(OBJECTIDKEY, ObjectID);

            foreach (string k in Fields.Keys)
            {
                ret.Add(k, Fields[k].GetToken(options));
            }

            foreach (var kvp in SubObjectCollections)
            {
                ret.Add(kvp.Key, kvp.Value.GetToken(options));
            }

            return ret;
        }

        /// <summary>
        /// Roots use the bare ID, and nested objects use "[id]" so that a path can address an
        /// element inside an array.
        /// </summary>
        protected override string _GetPathSegment()
        {
            if (IsRoot)
                return ObjectID;
            else
                return string.Format("[{0}]", ObjectID);
        }

        
    }
}
