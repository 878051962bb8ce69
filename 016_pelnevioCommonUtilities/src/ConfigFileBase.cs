/*
 * Base for configuration files kept as XML, whose settings are public properties holding entry
 * objects. The constructor stores the path and uses reflection to register every property whose
 * type derives from ConfigEntryBase. _GetHash later reads those registered entries, together with
 * the file name, to build one hash. Save moves the existing file aside as a ".previous" backup,
 * seals, and leaves the writing to the subclass's _Save. LoadFile deserializes through XMLHelper,
 * restores the path and calls Assert. The nested entry classes each keep a typed Value and an XML
 * text form, and convert between them with a pair of supplied functions.
 */
using System.Collections.Generic;
using System.Xml;
using System.Xml.Serialization;

namespace pelnevio.Common.Utilities
{
    public abstract class ConfigFileBase : Sealable
    {
        private string _FullPath;
        private string _Filename;

        private List<System.Reflection.PropertyInfo> _RegisteredProperties;

        protected static readonly pelnevio.Common.Logging.LogService log = new pelnevio.Common.Logging.LogService(NLog.LogManager.GetCurrentClassLogger());

        /// <summary>
        /// Normal entries are left out, so changing one of them does not alter the hash. Entries
        /// marked Sealed, Hashed or Encrypted are added as objects, and their ToString returns
        /// _GetHashValue. The file name always goes first.
        /// </summary>
        public override string _GetHash()
        {
            var hashers = new List<object>();
            hashers.Add(Filename);
            foreach (var proptype in _RegisteredProperties)
            {
                var val = proptype.GetValue(this) as ConfigEntryBase;
                if (val.Type != ConfigEntryBase.ConfigEntryTypes.Normal)
                {
                    hashers.Add(val);
                }
            }
            
            return MD5HashMultiple(hashers);
        }

        public abstract void _Save();

        /// <summary>
        /// RegisterProperties runs here, so the entry list exists before _GetHash can be called on
        /// an instance built through this constructor.
        /// </summary>
        protected ConfigFileBase(string fullPath)
        {
            FullPath = fullPath;
            RegisterProperties();
        }

        [XmlIgnore]
        public string FullPath
        {
            get { return _FullPath; }
            // Keeps Filename in step with the path, so "C:\cfg\app.xml" gives "app.xml". Only the
            // name enters _GetHash, so moving the file to another folder leaves that part of the
            // hash unchanged, while renaming it changes it.
            set { _FullPath = value; _Filename = System.IO.Path.GetFileName(_FullPath); }
        }

        private string Filename
        {
            get { return _Filename; }
        }


        /// <summary>
        /// Example: saving "app.xml" while "app.xml.previous" exists first deletes the old backup,
        /// then moves the current file to that name. If the delete fails, the move onto the
        /// existing name throws and is caught, so the current file stays where it is. Either
        /// failure is only logged, and Seal and _Save still run.
        /// </summary>
        public void Save()
        {
            if (System.IO.File.Exists(FullPath))
            {
                try
                {
                    string backupfilename = FullPath + ".previous";
                    if (System.IO.File.Exists(backupfilename))
                    {
                        try
                        {
                            System.IO.File.Delete(backupfilename);
                        }
                        catch (System.Exception e)
                        {
                            log.Warn(e, "Could not delete previous version");
                        }

                    }
                    System.IO.File.Move(FullPath, backupfilename);
                }
                catch (System.Exception e)
                {
                    log.Warn(e, "Could not rename current file");
                }
            }
            this.Seal();
            _Save();
        }

        /// <summary>
        /// FullPath is XmlIgnore, so deserialization leaves it unset. It is assigned from the path
        /// argument before Assert runs.
        /// </summary>
        public static T LoadFile<T>(string path) where T:ConfigFileBase
        {
            var ret = XMLHelper.LoadFromFile<T>(path);
            ret.FullPath = path;
            ret.Assert();
            return ret;
        }

        /// <summary>
        /// IsSubclassOf is strict, so a property declared as ConfigEntryBase itself is not
        /// registered, while one declared as ConfigEntryString is. Each call replaces the list
        /// rather than adding to it.
        /// </summary>
        protected void RegisterProperties()
        {
            _RegisteredProperties = new List<System.Reflection.PropertyInfo>();
            var props = this.GetType().GetProperties();
            for (var i = 0; i < props.Length; i++)
            {
                var propertyInfo = props[i];
                if (propertyInfo.PropertyType.IsSubclassOf(typeof(ConfigEntryBase)))
                {
                    log.Debug("Registering {0}", () => new object[] { propertyInfo.Name });
                    _RegisteredProperties.Add(propertyInfo);
                }
            }

        }

        public abstract class ConfigEntryBase : GalaSoft.MvvmLight.ObservableObject
        {
            /// <summary>
            /// Any value other than Normal puts the entry into the file hash.
            /// </summary>
            public enum ConfigEntryTypes { Normal, Sealed, Hashed, Encrypted }
            private ConfigEntryTypes _Type;

            public abstract string _GetHashValue();

            protected ConfigEntryBase()
            {
                Type = ConfigEntryTypes.Normal;
            }

            [XmlAttribute]
            public ConfigEntryTypes Type
            {
                get { return _Type; }
                set { _Type = value; }
            }

            public override string ToString()
            {
                return _GetHashValue();
            }
        }

        public abstract class ConfigEntry<T> : ConfigEntryBase
        {
            public abstract T Value { get; set; }
            public override  string _GetHashValue()
            {
                return this.Value.ToString();
            }
            protected ConfigEntry() { }
        }
        /// <summary>
        /// Holds the typed value in _Value and caches its text in _TextValue. The NOVAL marker
        /// means the cached text is stale and must be rebuilt by the converter on the next read.
        /// </summary>
        public abstract class TextConfigEntry<T> : ConfigEntryBase
        {
            System.Func<T, string> _Converter;
            System.Func<string, T> _Reverter;

            private T _DefaultValue;
            private bool _ValueAssigned;
            /// <summary>
            /// The setter puts _ValueAssigned back to false after applying the default. The entry
            /// therefore still counts as unassigned, and a later DefaultValue change overwrites it
            /// again until a real Value or loaded text arrives.
            /// </summary>
            public T DefaultValue
            {
                get { return _DefaultValue; }
                // Applies the default only while no value has been assigned or loaded.
                set { _DefaultValue = value; if (!_ValueAssigned) { Value = _DefaultValue; _ValueAssigned = false; } }
            }
            private const string NOVAL = "#NOVAL{10837CA9-1C83-4CD4-8637-2DD52E9BBC80}";
            string _TextValue;

            [XmlText]
            public string TextValue
            {
                get
                {
                    if (_TextValue == NOVAL) _TextValue = _Converter(this.Value);
                    return _TextValue;
                }
                // On load, the text is parsed by the reverter and pushed through Value. That
                // resets the cache, so the text read back later is the converter's output, not the
                // raw loaded string.
                set
                {
                    _TextValue = value;
                    this.Value = TryReverter();
                }
            }

            /// <summary>
            /// Example: a ConfigEntryBoolean loaded with "yes" makes bool.Parse throw. Value then
            /// becomes DefaultValue (false unless one was set), and TextValue reads back "False".
            /// </summary>
            private T TryReverter()
            {
                try
                {
                    return _Reverter(_TextValue);
                }
                catch (System.Exception e)
                {
                    return DefaultValue;
                }
            }

            public override string _GetHashValue()
            {
                return TextValue;
            }
            protected T _Value;

            [XmlIgnore]
            public T Value
            {
                get { return _Getter(); }
                set
                {
                    _Setter(value);
                    _ValueAssigned = true;
                    // Clears the cached text before notifying, so the next TextValue read reformats
                    // it from the new value.
                    this._TextValue = NOVAL;
                    RaisePropertyChanged("Value");
                    RaisePropertyChanged("TextValue");
                }
            }

            /// <summary>
            /// The getter and setter are the virtual storage hooks behind Value.
            /// ConfigEntryAutoGuid overrides the getter.
            /// </summary>
            protected virtual void _Setter(T val)
            {
                _Value = val;
            }

            protected virtual T _Getter()
            {
                return _Value;
            }

            public TextConfigEntry(System.Func<T, string> converter, System.Func<string, T> reverter)
            {
                _TextValue = NOVAL;
                _Converter = converter;
                _Reverter = reverter;
            }
        }

        public class ConfigEntryString : TextConfigEntry<string>
        {
            public ConfigEntryString() : base(s => s, s => s) { }
        }
        public class ConfigEntryBoolean : TextConfigEntry<bool>
        {
            public ConfigEntryBoolean() : base(b => b.ToString(), s => bool.Parse(s)) { }
        }
        public class ConfigEntryDouble : TextConfigEntry<double>
        {
            /// <summary>
            /// Written and read in the invariant culture, so a file saved under one culture's
            /// decimal separator loads under another.
            /// </summary>
            public ConfigEntryDouble() : base(d => d.ToString(System.Globalization.CultureInfo.InvariantCulture), s => double.Parse(s, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture)) { }
        }
        public class ConfigEntryDate : TextConfigEntry<System.DateTime>
        {
            /// <summary>
            /// Text that does not parse as a number gives 0 ticks, which is DateTime.MinValue. The
            /// reverter therefore never throws, and DefaultValue is never used as a fallback for
            /// this type.
            /// </summary>
            public ConfigEntryDate() : base(d => d.Ticks.ToString(), s => new System.DateTime(TryParseLong(s))) { }

            static long TryParseLong(string s)
            {
                long ret = 0;
                if(long.TryParse(s, out ret))
                {
                    return ret;
                } 
                else
                {
                    return 0;
                }
            }
        }
        public class ConfigEntryAutoGuid : TextConfigEntry<System.Guid>
        {
            public ConfigEntryAutoGuid() : base(g => g.ToString(), s => System.Guid.Parse(s)) { }

            /// <summary>
            /// The first read of an empty value creates and stores a new GUID, and TextValue reads
            /// Value when its cache is stale, so a fresh entry is written out with a generated
            /// GUID. Text that fails Guid.Parse falls back to DefaultValue, which is Guid.Empty
            /// unless set, and is then replaced by a new GUID on the next read.
            /// </summary>
            protected override System.Guid _Getter()
            {
                if (this._Value == System.Guid.Empty) this._Value = System.Guid.NewGuid();
                return this._Value;
            }
        }

    }
}
