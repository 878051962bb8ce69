/*
 * Holds an icon name and arbitrary content as change-notifying properties; each setter raises
 * PropertyChanged under the property's name only when the value changes.
 */
using GalaSoft.MvvmLight;

namespace pelnevio.Common.Utilities
{
    public class IconContent : ObservableObject
    {
        private string _IconName;
        
        public string IconName
        {
            get { return _IconName; }
            set { Set(nameof(IconName), ref _IconName, value); }
        }

        private object _Content;

        public object Content
        {
            get { return _Content; }
            set { Set(nameof(Content), ref _Content, value); }
        }
    }
}
