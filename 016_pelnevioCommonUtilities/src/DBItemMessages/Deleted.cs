/*
 * Broadcasts that a database item was deleted locally. Send builds a Success, Local message and
 * uses the target-list overload of SendNow only when targets is not null.
 */
using GalaSoft.MvvmLight.Messaging;
using System.Collections.Generic;

namespace pelnevio.Common.Utilities.DBItemMessages
{
    public class Deleted : DBItemMessageWithIDBase
    {
        private Deleted(DatabaseObjectIdentity id) : base(id, Actions.Deleted, Stati.Success, Origins.Local)
        {
        }

        public static void Send(DatabaseObjectIdentity id, IEnumerable<string> targets = null)
        {
            if (targets == null)
            {
                SendNow(new Deleted(id));
            }
            else
            {
                SendNow(new Deleted(id), targets);
            }
        }
    }
}
