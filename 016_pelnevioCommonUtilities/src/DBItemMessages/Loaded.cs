/*
 * Reports newly loaded remote data for a document. Send turns the document ID into an identity
 * with DatabaseObjectIdentity.FromID and passes token as SendNow's second argument.
 */
using GalaSoft.MvvmLight.Messaging;

namespace pelnevio.Common.Utilities.DBItemMessages
{
    public class Loaded : DBItemMessageWithIDBase
    {
        private Loaded(DatabaseObjectIdentity id) : base(id, Actions.NewDataLoaded, Stati.Success, Origins.Remote)
        {
        }
        public static void Send(string documentID, string token)
        {
            SendNow(new Loaded(DatabaseObjectIdentity.FromID(documentID)), token);
        }
    }
}
