using GalaSoft.MvvmLight.Messaging;
using pelnevio.Common.Utilities.DataObjects;
using System;

namespace pelnevio.Common.Utilities.DBItemMessages
{
    public abstract class DBItemMessageWithIDBase : DBItemMessageBase
    {
        /// <summary>
        /// The document ID is passed separately; the full identity becomes the payload.
        /// </summary>
        protected DBItemMessageWithIDBase(DatabaseObjectIdentity id, Actions action, Stati status, Origins origin) : base(id.DocumentID, action, status, origin, id)
        {
        }

        public Exception Exception => PayloadData is IdAndException ? ((IdAndException) PayloadData).Ex : null;

        /// <summary>
        /// The payload holds either a plain identity or an IdAndException pair.
        /// </summary>
        public virtual DatabaseObjectIdentity ID =>
            PayloadData is IdAndException ? ((IdAndException) PayloadData).ID : (DatabaseObjectIdentity) PayloadData;

        public class IdAndException
        {
            public DatabaseObjectIdentity ID;
            public Exception Ex;
        }
    }
}
