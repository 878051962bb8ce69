/*
 * Signals that loading has finished with a message that carries no item data. It is sent to the
 * given targets when they are supplied, and otherwise through the single-argument SendNow.
 */
using GalaSoft.MvvmLight.Messaging;
using System.Collections.Generic;

namespace pelnevio.Common.Utilities.DBItemMessages
{
    public class DoneLoading : DBMessageBase
    {
        private DoneLoading()
        {
        }

        public static void Send(DatabaseObjectIdentity id, IEnumerable<string> targets = null)
        {
            if (targets == null)
            {
                SendNow(new DoneLoading());
            }
            else
            {
                SendNow(new DoneLoading(), targets);
            }
        }
    }
}
