/*
 * Shared collection holding one placeholder node and reporting IsLoaded as false, so a folder can
 * show Loading... before its children arrive. The static constructor creates the instance, and
 * Instance also creates one if the field is null.
 */
using pelnevio.Common.Utilities.FileTree;

namespace pelnevio.Common.Utilities.FileTree
{
    public class UnloadedUriNodeCollection : UriNodeCollectionBase
    {
        static UnloadedUriNodeCollection _Instance;
        static UnloadedUriNodeCollection()
        {
            _Instance = new UnloadedUriNodeCollection();
        }

        private UnloadedUriNodeCollection():base(new UriNodeBase[] { new UnloadedUriNode() })
        {
            _IsLoaded = false;
        }
        public static UnloadedUriNodeCollection Instance
        {
            get
            {
                if (_Instance == null)
                {
                    _Instance = new UnloadedUriNodeCollection();
                }
                return _Instance;
            }
        }

    }
}
