/*
 * Models a JSON array of sub-objects as a list of ObjectModel children under one field of a parent
 * ObjectModel. Parsing turns each array element into a child, Add and Remove change that list, and
 * GetToken rebuilds a fresh array from the children. Output therefore follows the list, not the
 * token read at construction.
 */
using pelnevio.Common.Utilities.DataModel.Exceptions;
using Microsoft.VisualBasic.CompilerServices;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;

namespace pelnevio.Common.Utilities.DataModel
{
    public class SubObjectArrayModel : ModelBase<JArray>
    {
        private string _FieldID;
        private List<ObjectModel> _Objects;

        /// <summary>
        /// _FieldID and Parent are assigned only after the base constructor has parsed the array,
        /// so the children are created while this node has no ID or parent yet.
        /// </summary>
        public SubObjectArrayModel(string jsonString, string fieldID, ObjectModel parent) : base(jsonString)
        {
            _FieldID = fieldID;
            Parent = parent;
        }

        public SubObjectArrayModel(JArray token, string fieldID, ObjectModel parent) : base(token)
        {
            _FieldID = fieldID;
            Parent = parent;
        }

        public ObjectModel GetSubObject(string id)
        {
            try
            {
                // Find yields null when no child's ObjectID matches, and any exception also
                // produces null.
                return Objects.Find((o => { return string.CompareOrdinal(o.ObjectID, id) == 0; }));
            }
            catch (Exception)
            {
                return null;
            }
        }

        internal List<ObjectModel> Objects
        {
            get
            {
                // Created lazily, so the list exists even when ParseToken fills it during the base
                // constructor.
                if (_Objects == null)
                {
                    _Objects = new List<ObjectModel>();
                }

                return _Objects;
            }
        }

        public override void ParseToken()
        {
            try
            {
                // Each element is cast to JObject, so a non-object element throws and is rethrown
                // as DataModelException.
                foreach (JObject subobjectdata in DataToken)
                {
                    Add(subobjectdata);
                }
            }
            catch (Exception ex)
            {
                throw new DataModelException("Error while Parsing SubObjects Array", ex);
            }
        }


        internal bool Remove(ObjectModel item)
        {
            // The child is detached even when it is not in the list, in which case Remove returns
            // false.
            item.Parent = null;
            return Objects.Remove(item);
        }

        internal string Add(JObject subobjectdata)
        {
            // The new child gets this array as its parent, and its ObjectID is returned to the
            // caller.
            ObjectModel subObject = new ObjectModel(subobjectdata, this);
            Objects.Add(subObject);

            return subObject.ObjectID;
        }

        protected internal override JToken GetToken(GetTokenOptions options = null)
        {
            var arr = new JArray();

            // Each child serializes with the same options, so a ValueOnly request applies
            // throughout the array.
            foreach (var o in Objects)
            {
                arr.Add(o.GetToken(options));
            }

            return arr;
        }

        /// <summary>
        /// The field ID serves as this node's ID and so becomes its path segment.
        /// </summary>
        protected override string _GetID() => _FieldID;
    }
}
