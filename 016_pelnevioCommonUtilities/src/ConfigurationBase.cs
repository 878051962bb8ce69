/*
 * Typed configuration holder: Active lazily creates a default T. SaveToFile and LoadFromFile write
 * and read it through XMLHelper, and both record the file's folder as BasePath, which GetRelative
 * then uses to resolve references.
 */
using System;
using System.IO;

namespace pelnevio.Common.Utilities
{
    public class ConfigurationBase<T> : ConfigurationBase
    {
        T _Active;
        public T Active
        {
            get
            {
                if (_Active == null)
                    _Active = Activator.CreateInstance<T>();
                return _Active;
            }
        }

        public void SaveToFile(string sFile)
        {
            BasePath = Path.GetDirectoryName(sFile);
            XMLHelper.SaveToFile<T>(Active, sFile);
        }

        /// <summary>
        /// Replaces Active wholesale; if the helper returns null, the next read of Active creates a
        /// fresh default.
        /// </summary>
        public void LoadFromFile(string sFile)
        {
            _Active = XMLHelper.LoadFromFile<T>(sFile);
            BasePath = Path.GetDirectoryName(sFile);
        }
    }

    public class ConfigurationBase
    {
        string _BasePath;

        public string BasePath { get => _BasePath; set => _BasePath = value; }

        public string GetRelative(string fileReference)
        {
            return Path.Combine(BasePath, fileReference);
        }
    }
}
