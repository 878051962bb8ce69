/*
 * Holds one embedded resource's full manifest name and text, and derives short names from its
 * dot-separated segments.
 */
using System;
using System.Collections.Generic;
using System.Resources;
using System.Linq;

namespace CosmosDBResources
{
    public class StaticResource
    {
        private string _fullName;
        private string _body;
        public string FullName  => _fullName;
        public string Body => _body;
        private List<string> _NameParts;
        /// <summary>
        /// Takes the second-to-last segment: for "App.sp.createItem.js", Name is "createItem" and
        /// FileName "createItem.js"; a name without a dot throws.
        /// </summary>
        public string Name => NameParts[NameParts.Count - 2];
        public string FileName => NameParts[NameParts.Count - 2] + "." + NameParts[NameParts.Count - 1];

        /// <summary>
        /// Splits once on first use and caches the result.
        /// </summary>
        private List<string> NameParts
        {
            get
            {
                if (_NameParts == null)
                {
                    _NameParts = FullName.Split('.').ToList();
                }
                return _NameParts;
            }
        }

        public StaticResource(string fullName, string body)
        {
            _body = body;
            _fullName = fullName;
        }


    }
}
