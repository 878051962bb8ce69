/*
 * Reports an item deleted on the remote side. It uses the same Deleted action as Deleted but with
 * Remote origin, so receivers must look at the origin to tell the two apart.
 */
using GalaSoft.MvvmLight.Messaging;
using System.Collections.Generic;

namespace pelnevio.Common.Utilities.DBItemMessages
{
    public class Removed : DBItemMessageWithIDBase
    {
        private Removed(DatabaseObjectIdentity id) : base(id, Actions.Deleted, Stati.Success, Origins.Remote)
        {
        }

        public static void Send(DatabaseObjectIdentity id, IEnumerable<string> targets = null)
        {
            if (targets == null)
            {
                SendNow(new Removed(id));
            }
            else
            {
                SendNow(new Removed(id), targets);
            }
        }
    }
}
