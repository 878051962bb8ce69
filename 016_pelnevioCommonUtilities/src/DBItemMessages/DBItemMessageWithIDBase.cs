/*
 * Base for item messages that carry a database identity. It passes the identity's DocumentID to
 * the base message and stores a payload: the identity itself for successes, or an IdAndException
 * pair for failures. The ID and Exception properties unpack whichever form was stored.
 */
using GalaSoft.MvvmLight.Messaging;
using System;

namespace pelnevio.Common.Utilities.DBItemMessages
{
    public abstract class DBItemMessageWithIDBase : DBItemMessageBase
    {
        protected DBItemMessageWithIDBase(DatabaseObjectIdentity id, Actions action, Stati status, Origins origin) : base(id.DocumentID, action, status, origin, id)
        {
        }

        /// <summary>
        /// For failures: the payload pairs the identity with the exception.
        /// </summary>
        protected DBItemMessageWithIDBase(DatabaseObjectIdentity id, Actions action, Stati status, Origins origin, Exception ex) : base(id.DocumentID, action, status, origin, new IdAndException { ID = id, Ex = ex })
        {
        }

        public Exception Exception => PayloadData is IdAndException ? ((IdAndException) PayloadData).Ex : null;

        /// <summary>
        /// Any payload that is not an IdAndException is cast to DatabaseObjectIdentity, so
        /// subclasses must store one of these two types.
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
