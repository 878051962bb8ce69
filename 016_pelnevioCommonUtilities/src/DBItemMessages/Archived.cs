/*
 * Broadcasts that a database item was archived locally. Send wraps the identity in a success
 * message and passes it to SendNow, using the overload that takes a target list only when targets
 * is not null.
 */
using GalaSoft.MvvmLight.Messaging;
using System.Collections.Generic;

namespace pelnevio.Common.Utilities.DBItemMessages
{
    public class Archived : DBItemMessageWithIDBase
    {
        private Archived(DatabaseObjectIdentity id) : base(id, Actions.Archived, Stati.Success, Origins.Local)
        {
        }

        public static void Send(DatabaseObjectIdentity id, IEnumerable<string> targets = null)
        {
            if (targets == null)
            {
                SendNow(new Archived(id));
            }
            else
            {
                SendNow(new Archived(id), targets);
            }
        }
    }
}
