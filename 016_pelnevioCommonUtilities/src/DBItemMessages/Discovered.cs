/*
 * Reports remote discovery of an item. Send builds a success message from a scaffold item, taking
 * the identity from its CurrentID and exposing the scaffold to receivers through Scaffold. Failed
 * builds a Failure message that pairs an identity with an exception, which receivers read back
 * through ID and Exception.
 */
using GalaSoft.MvvmLight.Messaging;
using System;
using System.Collections.Generic;

namespace pelnevio.Common.Utilities.DBItemMessages
{
    public class Discovered : DBItemMessageWithIDBase
    {
        private IDBItem _Scaffold;

        /// <summary>
        /// The scaffold must be non-null, because its CurrentID is read in the base constructor
        /// call before this body runs.
        /// </summary>
        private Discovered(IDBItem scaffold) : base(scaffold.CurrentID, Actions.Discovered, Stati.Success, Origins.Remote)
        {
            _Scaffold = scaffold;
        }

        /// <summary>
        /// Scaffold stays null for failures.
        /// </summary>
        private Discovered(DatabaseObjectIdentity id, Exception ex) : base(id, Actions.Discovered, Stati.Failure, Origins.Remote, ex)
        {
        }

        public IDBItem Scaffold => _Scaffold;


        public static void Send(IDBItem scaffold, IEnumerable<string> targets = null)
        {
            if (targets == null)
            {
                SendNow(new Discovered(scaffold));
            }
            else
            {
                SendNow(new Discovered(scaffold), targets);
            }
        }

        public static void Failed(DatabaseObjectIdentity id, Exception ex, IEnumerable<string> targets = null)
        {
            if (targets == null)
            {
                SendNow(new Discovered(id, ex));
            }
            else
            {
                SendNow(new Discovered(id, ex), targets);
            }
        }
    }
}
