/*
 * Asks for an item's data to be supplied, using a Success, Local message with the DataRequested
 * action. Send uses the target-list overload of SendNow only when targets is not null.
 */
using GalaSoft.MvvmLight.Messaging;
using System.Collections.Generic;

namespace pelnevio.Common.Utilities.DBItemMessages
{
    public class RequestData : DBItemMessageWithIDBase
    {
        private RequestData(DatabaseObjectIdentity id) : base(id, Actions.DataRequested, Stati.Success, Origins.Local)
        {
        }

        public static void Send(DatabaseObjectIdentity id, IEnumerable<string> targets = null)
        {
            if (targets == null)
            {
                SendNow(new RequestData(id));
            }
            else
            {
                SendNow(new RequestData(id), targets);
            }
        }
    }
}
