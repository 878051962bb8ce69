/*
 * Base attribute for assemblies carrying an info text; its constructor is protected, so it can
 * only be applied through a derived attribute class.
 */
using System;

namespace pelnevio.Common.Utilities
{
    [AttributeUsage(AttributeTargets.Assembly)]
    public class TodoFrameworkAssemblyAttribute : Attribute
    {
        private string _InfoText;

        protected TodoFrameworkAssemblyAttribute(string infoText)
        {
            InfoText = infoText;
        }

        public string InfoText
        {
            get { return _InfoText; }
            set { _InfoText = value; }
        }
    }
}
