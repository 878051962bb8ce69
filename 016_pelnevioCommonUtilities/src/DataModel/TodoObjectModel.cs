/*
 * Wraps an ObjectModel tree as a bindable document addressed by path strings. Values, comments and
 * sub-object arrays are found through FindModelByPath, may be created when missing depending on
 * ModelOptions, and are read or changed through ValueModel and SubObjectArrayModel nodes. Each
 * successful change clears the cached JSON text so that GetJSON regenerates it, and most changes
 * raise a PropertyChanged event named after the kind of change and its path. Creating missing
 * nodes splits paths with the static ModelBase.PathHelper, which must be set beforehand.
 */
using pelnevio.Common.Logging;
using pelnevio.Common.Utilities;
using pelnevio.Common.Utilities.DataModel;
using pelnevio.Common.Utilities.DataModel.Exceptions;
using Microsoft.VisualBasic.CompilerServices;
using NLog;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using GalaSoft.MvvmLight;

namespace pelnevio.Common.Utilities.DataModel
{
    public class TodoObjectModel : ObservableObject, IEquatable<TodoObjectModel>
    {
        #region " Properties "
        #region " Private and Logging "
        /// <summary>
        /// Cached GetJSON text. An empty string means the cache is stale, and each successful
        /// change resets it to empty.
        /// </summary>
        private string _CurrentJSON;

        private static readonly LogService log = new LogService(NLog.LogManager.GetCurrentClassLogger());
        private ObjectModel _ObjectModel;

        private ModelOptions _Options;
        #endregion
        #region " Indexer "
        [IndexerName("Value")]
        public object this[string path]
        {
            // Reading goes through GetValueModel, so with CreateMissingFields on a read of a
            // missing path creates the field, and with it off the read throws
            // ChildNotFoundException.
            get => GetValueModel(path).GetValue<object>();
            set
            {
                // SetValue returns false when the stored value already equals the new one, so an
                // unchanged write neither clears the cache nor raises Value[path].
                if (GetValueModel(path).SetValue(value))
                {
                    _CurrentJSON = "";

                    RaiseValue(path);
                }
            }
        }
        #endregion

        #region " Bool Indexer "

        public bool IsNull(string path)
        {
            var valueModel = GetValueModel(path);
            // The null check covers a missing parent object, for which GetValueModel returns null
            // instead of creating the field.
            return valueModel == null || valueModel.IsNull;
        }
        #endregion
        #region " Model-Access Indexer "
        public T GetValue<T>(string path) => GetValueModel(path).GetValue<T>();

        public bool SetValueToNull(string path)
        {
            // Any failure, including a missing field while CreateMissingFields is off, returns
            // false instead of throwing. Success clears the cache but raises no change
            // notification.
            try
            {
                GetValueModel(path).SetNull();
                _CurrentJSON = "";
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        public bool SetValue<T>(string path, T value)
        {
            if (GetValueModel(path).SetValue(value))
            {
                _CurrentJSON = "";
                RaiseValue(path);
                return true;
            }

            return false;
        }

        public bool SetValueFromJson(string path, string newValue)
        {
            // Unlike SetValue, this replaces the value without comparing, so it returns true and
            // notifies even when the JSON equals the current value. Malformed JSON returns false.
            if (GetValueModel(path).SetValueFromJson(newValue))
            {
                _CurrentJSON = "";
                RaiseValue(path);
                return true;
            }

            return false;
        }
        #endregion
        #region " Comment Indexer "

        public string Comment(string path) => GetValueModel(path).GetComment();

        public void Comment(string path, string value)
        {
            // Writing null stores a JSON null, which reads back as an empty string, so null
            // written over an empty comment counts as unchanged and raises nothing.
            if (GetValueModel(path).SetComment(value))
            {
                _CurrentJSON = "";
                RaiseComment(path);
            }
        }

        #endregion
        #region " SubObjects Indexer "

        public JObject SubObjectData(string path, string id)
        {
            var r = GetSubObjectsFromPath(path);

            // Returns null when no array model is found at path.
            return r?.GetSubObject(id).DataToken;
        }

        public IEnumerable<string> SubObjects(string path)
        {
            var r = GetSubObjectsFromPath(path);
            // A missing array yields an empty sequence rather than null.
            return r != null ? r.Objects.Select(SO => (SO.ObjectID)) : new string[] { };
        }

        private SubObjectArrayModel GetSubObjectsFromPath(string path)
        {
            SubObjectArrayModel r = _ObjectModel.FindModelByPath<SubObjectArrayModel>(path);
            if (r == null)
            {
                // With ThrowForMissingSubObject on, a missing array is an error. Otherwise the
                // path is split by GetLastNode into Head and Tail, the array Tail is created under
                // the object at Head (the root when Head is empty), and the result stays null if
                // that object cannot be found.
                if (Options.ThrowForMissingSubObject)
                {
                    throw new ChildNotFoundException(path);
                }
                else
                {
                    try
                    {
                        var headAndTail = ModelBase.PathHelper.GetLastNode(path);

                        ObjectModel parent;
                        if (!string.Equals(headAndTail.Head, "", StringComparison.Ordinal))
                        {
                            parent = _ObjectModel.FindModelByPath<ObjectModel>(headAndTail.Head);
                        }
                        else
                        {
                            parent = _ObjectModel;
                        }

                        if (parent != null)
                        {
                            r = parent.CreateSubObjects(headAndTail.Tail);
                        }
                    }
                    catch (Exception)
                    {
                        // Any failure while splitting the path or creating the array becomes
                        // ChildNotFoundException, and the inner exception is not kept.
                        throw new ChildNotFoundException(path);
                    }
                }
            }

            return r;
        }
        #endregion

        /// <summary>
        /// Replaces the array at path with the parsed JSON through InjectSubObjects, resolving the
        /// parent object as GetSubObjectsFromPath does. It returns true whenever it does not throw,
        /// including when the parent object is not found and nothing changes. JSON parse errors and
        /// every other failure become ChildNotFoundException.
        /// </summary>
        public bool SubObjectsFromJson(string path, string json)
        {
            try
            {
                var headAndTail = ModelBase.PathHelper.GetLastNode(path);

                ObjectModel parent;
                if (!string.Equals(headAndTail.Head, "", StringComparison.Ordinal))
                {
                    parent = _ObjectModel.FindModelByPath<ObjectModel>(headAndTail.Head);
                }
                else
                {
                    parent = _ObjectModel;
                }

                if (parent != null)
                {
                    parent.InjectSubObjects(headAndTail.Tail, JArray.Parse(json));
                    _CurrentJSON = "";
                    RaiseSubObjects(path);
                }
            }
            catch (Exception)
            {
                throw new ChildNotFoundException(path);
            }

            return true;
        }

        #region " Object Manipulators "

        public string AddSubObject(string path, JObject scaffold = null)

        {
            // A null scaffold is replaced by an empty JObject, and the method recurses once with
            // it.
            if (scaffold == null)
            {
                return AddSubObject(path, new JObject());
            }

            // A missing array may be created here depending on Options, and a null result from an
            // unfound parent throws ChildNotFoundException. The method returns the new child's
            // ObjectID.
            SubObjectArrayModel r = GetSubObjectsFromPath(path) ?? throw new ChildNotFoundException(path);

            string id = r.Add(scaffold);
            _CurrentJSON = "";
            RaiseSubObjects(path);
            return id;
        }

        public void RemoveSubObject(string path)

        {
            ObjectModel r = _ObjectModel.FindModelByPath<ObjectModel>(path);
            if (r == null)
            {
                // With ThrowForMissingSubObject off, removing a path that does not exist does
                // nothing.
                if (Options.ThrowForMissingSubObject)
                {
                    throw new ChildNotFoundException(path);
                }

                return;
            }

            // The path must name an object inside a sub-object array, because its Parent is cast
            // to SubObjectArrayModel. The change is announced on that array's path, not on the
            // removed object's.
            SubObjectArrayModel parent = (SubObjectArrayModel) r.Parent;
            parent.Remove(r);
            _CurrentJSON = "";
            RaiseSubObjects(parent.Path);
        }

        #endregion
        #region " Model access "
        public JObject GetJObject(GetTokenOptions options = null)
        {
            if (options == null)
            {
                // Null options fall back to GetTokenOptions.Default, whereas GetJSON passes no
                // options at all.
                options = GetTokenOptions.Default;
            }

            return (JObject) _ObjectModel.GetToken(options);
        }

        public string GetJSON()
        {
            // The text is regenerated only after a change has cleared the cache, and is then
            // reused until the next change.
            if (string.Equals(_CurrentJSON, "", StringComparison.Ordinal))
            {
                _CurrentJSON = _ObjectModel.GetToken().ToString();
            }

            return _CurrentJSON;
        }

        private void SetModel(ObjectModel model)
        {
            _ObjectModel = model;
        }

        /// <summary>
        /// Replaces the whole tree and clears the cached GetJSON text.
        /// </summary>
        public void SetJSON(string jsonString)
        {
            SetModel(new ObjectModel(jsonString));
            _CurrentJSON = "";
        }

        #endregion
        #endregion

        /// <summary>
        /// Starts from an empty JSON object.
        /// </summary>
        public TodoObjectModel() : this("{}")
        {
        }

        public TodoObjectModel(string jsonString)
        {
            _CurrentJSON = "";
            SetModel(new ObjectModel(jsonString));
        }

        public TodoObjectModel(JObject token)
        {
            _CurrentJSON = "";
            SetModel(new ObjectModel(token));
        }

        public ObjectModel Model => _ObjectModel;

        public ModelOptions Options
        {
            get
            {
                // Created on first use with default settings, so assigning null later restores the
                // defaults on the next read.
                if (_Options == null)
                {
                    _Options = new ModelOptions();
                }

                return _Options;
            }

            set => _Options = value;
        }

        private void RaiseValue(string path) => NotifyChange("Value", path);

        private void RaiseComment(string path) => NotifyChange("Comment", path);


        private void RaiseSubObjects(string path) => NotifyChange("SubObjects", path);

        /// <summary>
        /// Event names take the form Kind[path]: changing the value at path "a" raises "Value[a]",
        /// which lets bindings listen to a single field.
        /// </summary>
        private void NotifyChange(string propertyName, string path) => RaisePropertyChanged($"{propertyName}[{path}]");


        private ValueModel GetValueModel(string path, bool create = false)
        {
            // If no ValueModel exists at path, CreateMissingFields decides between throwing and
            // creating the field under its parent object, which is the root when Head is empty. An
            // unfound parent leaves the result null.
            var valueModel = _ObjectModel.FindModelByPath<ValueModel>(path);
            if (valueModel == null)
            {
                if (!Options.CreateMissingFields)
                {
                    throw new ChildNotFoundException(path);
                }

                try
                {
                    var headAndTail = ModelBase.PathHelper.GetLastNode(path);
                    ObjectModel parent;
                    if (!string.Equals(headAndTail.Head, "", StringComparison.Ordinal))
                    {
                        parent = _ObjectModel.FindModelByPath<ObjectModel>(headAndTail.Head);
                    }
                    else
                    {
                        parent = _ObjectModel;
                    }

                    if (parent != null)
                    {
                        return parent.CreateField(headAndTail.Tail);
                    }
                }
                catch (Exception)
                {
                    throw new ChildNotFoundException(path);
                }
            }

            return valueModel;
        }

        /// <summary>
        /// Compares the two full serialized trees structurally, so the cached text plays no part in
        /// equality.
        /// </summary>
        public bool Equals(TodoObjectModel other) => JToken.DeepEquals(Model.GetToken(), other.Model.GetToken());

        public class ModelOptions
        {
            private bool _CreateMissingFields;
            private bool _ThrowForMissingSubObject;

            /// <summary>
            /// By default, missing fields are created on access, and missing sub-object arrays are
            /// created rather than reported by an exception.
            /// </summary>
            public ModelOptions()
            {
                CreateMissingFields = true;
                ThrowForMissingSubObject = false;
            }

            public bool CreateMissingFields { get => _CreateMissingFields; set => _CreateMissingFields = value; }

            public bool ThrowForMissingSubObject
            {
                get => _ThrowForMissingSubObject;
                set => _ThrowForMissingSubObject = value;
            }
        }
    }
}
