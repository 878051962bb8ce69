/*
 * Announces a newly created document by ID with a Success, Local message that carries the
 * Discovered action.
 */
namespace pelnevio.Common.Utilities.DBItemMessages
{
    public class Created : DBItemMessageBase
    {
        private Created(string documentID) : base(documentID, Actions.Discovered, Stati.Success, Origins.Local)
        {
        }

        public static void Send(string id)
        {
            SendNow(new Created(id));
        }
    }
}
