using System;

namespace pelnevio.Common.Utilities
{
    /// <summary>
    /// wrapper around simple values for when we want to have a field in the model that can be updated by the server and
    /// issue feedback back to the client
    /// </summary>
    [Serializable]
    public class WriteItemFeedback
    {
        public WriteItemFeedback()
        {
            // starts as an empty string, never null, for a newly created item
            DatabaseID = "";
        }

        private string _DatabaseID;

        /// <summary>
        /// allows the server to signal to the client 
        /// who then generates a placeholder object, which then gets 
        /// replaces with the actual model
        /// </summary>
        public string DatabaseID { get { return _DatabaseID; } set { _DatabaseID = value; } }

        private long _Timestamp;

        /// <summary>
        /// tracks the last change to the item.
        /// Server issues, client can be ahead or behind
        /// </summary>
        public long Timestamp { get { return _Timestamp; } set { _Timestamp = value; } }

    }
}
