/*
 * Reports a remote load of updated data for one item: a success when ex is null, and otherwise a
 * failure whose payload pairs the identity with ex. Both forms are sent with the item's DocumentID
 * as SendNow's second argument, and receivers read the result through ID and Exception.
 */
using GalaSoft.MvvmLight.Messaging;
using pelnevio.Common.Logging;
using NLog;
using System;

namespace pelnevio.Common.Utilities.DBItemMessages
{
    public class Updated : DBItemMessageWithIDBase
    {
        private static readonly LogService log = new LogService(NLog.LogManager.GetCurrentClassLogger());


        private Updated(DatabaseObjectIdentity id) : base(id, Actions.UpdatedDataLoaded, Stati.Success, Origins.Remote)
        {
        }

        private Updated(DatabaseObjectIdentity id, Exception ex) : base(id, Actions.UpdatedDataLoaded, Stati.Failure, Origins.Remote, ex)
        {
        }

        public static void Send(DatabaseObjectIdentity id, Exception ex = null)
        {
            if (ex == null)
            {
                SendNow(new Updated(id), id.DocumentID);
            }
            else
            {
                SendNow(new Updated(id, ex), id.DocumentID);
            }
        }
    }
}
