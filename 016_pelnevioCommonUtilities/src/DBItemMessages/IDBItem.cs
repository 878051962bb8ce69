/*
 * Contract for database items: an item converts to and from a DocumentInfo, exposes meta
 * information and a settable identity, and is notified of a Stored message through OnStored.
 * DataStates names stages such as downloading, uploading and synched.
 */
namespace pelnevio.Common.Utilities.DBItemMessages {
    public enum DataStates {
        Undefined,
        Discovered,
        Downloading,
        Dirty,
        Uploading,
        Synched,
        Faulty,
        Deleting
    }

    public interface IDBItem : global::pelnevio.todoService.Syrenia.Expressions.IBoolMatchable, global::pelnevio.Common.Utilities.Interfaces.IUniqueModel {
        enum ConversionResults {
            Accepted,
            NoChange,
            Updated,
            Faulty,
            Undefined
        }

        /// <summary>
        /// The returned ConversionResults value says whether the document was accepted, left
        /// unchanged, updated or faulty.
        /// </summary>
        ConversionResults SetDoc(DocumentInfo docInfo);
        Json.MetaInformationBase GetMetaInfo();

        DocumentInfo ToDoc();
        DatabaseObjectIdentity CurrentID { get; set; }
        void OnStored(Stored msg);
    }
}
