/*
 * Plain data holder that pairs a change timestamp with its text through read-write properties.
 */
using pelnevio.Common.Logging;
using System;

namespace pelnevio.Common.Utilities
{
    public class Changelog
    {
        DateTime _LastChange;
        string _Text;

        public DateTime LastChange { get => _LastChange; set => _LastChange = value; }
        public string Text { get => _Text; set => _Text = value; }
    }


    
}
