/*
 * Base of the data-model tree. Each node knows its Parent, builds its path through a shared static
 * path helper, and carries a dirty flag that spreads upward to its ancestors.
 */
using pelnevio.Common.Utilities.DataModel.Exceptions;
using Microsoft.VisualBasic.CompilerServices;
using GalaSoft.MvvmLight;

namespace pelnevio.Common.Utilities.DataModel
{
    public abstract class ModelBase : HierarchicalObjectBase
    {
        private static ServicePathHelperBase _PathHelper;

        private bool _IsDirty;
        
        protected ModelBase()
        {
            _IsDirty = false;
        }

        /// <summary>
        /// Must be assigned before Path is read, because GetPath calls through it without a check.
        /// </summary>
        public static ServicePathHelperBase PathHelper { get => _PathHelper; set => _PathHelper = value; }

        /// <summary>
        /// Each node contributes a dot followed by its ID to the path that the helper assembles.
        /// </summary>
        protected override string _GetPathSegment() => "." + ID;

        protected string GetPath() => PathHelper.GetPathToRoot(this, false, false);

        public string Path => GetPath();

        public bool IsDirty
        {
            get => _IsDirty;
            set
            {
                if (value != _IsDirty)
                {
                    _IsDirty = value;
                    RaisePropertyChanged("IsDirty");
                    // Only true propagates: marking a node dirty marks every ancestor up to the
                    // root, while clearing a child leaves its ancestors dirty. Parent must be a
                    // ModelBase, or the cast throws.
                    if (_IsDirty && Parent != null)
                    {
                        ((ModelBase) Parent).IsDirty = true;
                    }
                }
            }
        }

        /// <summary>
        /// Searches descendants for a node of type T whose Path matches path exactly under ordinal
        /// comparison.
        /// </summary>
        internal T FindModelByPath<T>(string path) where T : ModelBase
        {
            return FindChildByPredicate<T>((m) => { return string.CompareOrdinal(m.Path, path) == 0; });
        }
    }
}
