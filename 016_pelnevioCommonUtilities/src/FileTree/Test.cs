/*
 * View model that parses a typed path into a URI and exposes its chain of ancestor URIs for
 * binding, next to the two providers passed to it. Setting TestPath notifies TestUri and
 * PathsToRoot as well, since both are recomputed on every read.
 */
using GalaSoft.MvvmLight;
using System;
using System.Collections.Generic;

namespace pelnevio.Common.Utilities.FileTree
{
    public class Test : ObservableObject
    {
        string _TestPath;
        IUriProvider _Tree;
        IUriProvider _Tree2;

        public string TestPath { get { return _TestPath; } set { if(Set(ref _TestPath, value)) { RaisePropertyChanged(() => TestUri); RaisePropertyChanged(() => PathsToRoot); } } }
        public Uri TestUri
        {
            get
            {
                try
                {
                    return new Uri(TestPath);
                }
                catch (Exception ex)
                {
                    // An unparsable or null path yields a fixed placeholder URI instead of an
                    // exception, so PathsToRoot still has input.
                    return new Uri("error://in/uri");
                }
            }
        }
        public Test(IUriProvider tree, IUriProvider tree2)
        {
            _Tree = tree;
            _Tree2 = tree2;
        }

        public IUriProvider FileSystem
        {
            get
            {
                return _Tree;
            }
        }

        public IUriProvider SharePoint
        {
            get
            {
                return _Tree2;
            }
        }

        public List<Uri> PathsToRoot
        {
            get
            {
                return UriHelper.PathsToRoot(TestUri);
            }
        }
    }
}
