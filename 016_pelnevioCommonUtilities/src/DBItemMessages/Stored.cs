/*
 * Reports the outcome of a remote save for one item. Send picks the success or failure constructor
 * by whether ex is null, and in both cases passes the item's DocumentID as SendNow's second
 * argument. Register hands the item's OnStored to RegisterDBItem together with the optional
 * specific messenger.
 */
using GalaSoft.MvvmLight.Messaging;
using System;

namespace pelnevio.Common.Utilities.DBItemMessages
{
    public class Stored : DBItemMessageWithIDBase
    {
        private Stored(DatabaseObjectIdentity id) : base(id, Actions.Saved, Stati.Success, Origins.Remote)
        {
        }

        private Stored(DatabaseObjectIdentity id, Exception ex) : base(id, Actions.Saved, Stati.Failure, Origins.Remote, ex)
        {
        }

        public static void Register(IDBItem obj, IMessenger specificMessenger = null)
        {
            RegisterDBItem<Stored>(obj, specificMessenger, obj.OnStored);
        }

        public static void Send(DatabaseObjectIdentity id, Exception ex = null)
        {
            if (ex == null)
            {
                SendNow(new Stored(id), id.DocumentID);
            }
            else
            {
                SendNow(new Stored(id, ex), id.DocumentID);
            }
        }
    }
}
