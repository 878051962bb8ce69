/*
 * Holds the identity of a stored document (its document ID, definition ID and status) along with a
 * DatabaseID inherited from WriteItemFeedback. Static factories build new, bare or placeholder
 * identities. ExtractMetaInfo copies the three own fields into a MetaInformationBase. SendVia and
 * SendUpdateSignalVia publish the instance on a GalaSoft messenger; the second passes the document
 * ID as the token, so only receivers registered for that ID get it.
 */
using System;
using System.Security;

using GalaSoft.MvvmLight.Messaging;
using pelnevio.Common.Utilities.Json;
using Microsoft.VisualBasic.CompilerServices;

namespace pelnevio.Common.Utilities
{
    /// <summary>
    /// Identifies an Object across Databases and the object in the database
    /// </summary>
    public class DatabaseObjectIdentity : WriteItemFeedback
    {
        private string _DocumentID;
        private DocumentStati _DocumentStatus;
        private string _DefinitionID;
        private static DatabaseObjectIdentity _Undefined;

        private static int ValidityTimeout = 20;
        public DatabaseObjectIdentity()
        {
            // A bare identity, including one built by FromID, stays Undefined until a status is
            // assigned; only the MakeNew factories set Current.
            DocumentStatus = DocumentStati.Undefined;
        }

        public string DocumentID
        {
            get
            {
                return _DocumentID;
            }

            set
            {
                _DocumentID = value;
            }
        }

        public DocumentStati DocumentStatus
        {
            get
            {
                return _DocumentStatus;
            }

            set
            {
                _DocumentStatus = value;
            }
        }


        public string DefinitionID
        {
            get
            {
                return _DefinitionID;
            }

            set
            {
                _DefinitionID = value;
            }
        }

        public MetaInformationBase ExtractMetaInfo()
        {
            MetaInformationBase metainfo = new MetaInformationBase();
            metainfo.DefinitionID = DefinitionID;
            metainfo.DocumentID = DocumentID;
            metainfo.DocumentStatus = DocumentStatus;
            return metainfo;
        }

        public void SendVia(IMessenger messenger)
        {
            // The `is object` test skips a null messenger silently instead of throwing.
            if (messenger is object)
            {
                messenger.Send(this);
            }
        }

        public void SendUpdateSignalVia(IMessenger messenger)
        {
            if (messenger is object)
            {
                // Recipients registered with the same DocumentID string as token receive this; a
                // null DocumentID sends without a token string.
                messenger.Send(this, DocumentID);
            }
        }

        public static DatabaseObjectIdentity FromID(string id)
        {
            DatabaseObjectIdentity obj = new DatabaseObjectIdentity();
            obj.DocumentID = id;
            return obj;
        }

        public static DatabaseObjectIdentity MakeNew(Type sourceType)
        {
            DatabaseObjectIdentity obj = new DatabaseObjectIdentity();
            // Uses the type's full name: a class Foo in namespace Bar gives "Bar.Foo", matching
            // what the string overload would store for that text.
            obj.DefinitionID = sourceType.FullName;
            // Each call gets a fresh GUID in its hyphenated string form.
            obj.DocumentID = Guid.NewGuid().ToString();
            obj.DocumentStatus = DocumentStati.Current;
            return obj;
        }

        public static DatabaseObjectIdentity MakeNew(string definitionID)
        {
            DatabaseObjectIdentity obj = new DatabaseObjectIdentity();
            obj.DefinitionID = definitionID;
            obj.DocumentID = Guid.NewGuid().ToString();
            obj.DocumentStatus = DocumentStati.Current;
            return obj;
        }

        public static DatabaseObjectIdentity Undefined
        {
            get
            {
                // Built on first access and cached, so every later read returns the same shared
                // instance and changes to it are seen by all callers.
                if (_Undefined is null)
                {
                    var undefined = new DatabaseObjectIdentity();
                    // DocumentID and DatabaseID both take the empty GUID's string form;
                    // DefinitionID is left null.
                    undefined.DocumentID = Guid.Empty.ToString();
                    undefined.DatabaseID = Guid.Empty.ToString();
                    undefined.DocumentStatus = DocumentStati.Undefined;
                    _Undefined = undefined;
                }

                return _Undefined;
            }
        }

        public override string ToString()
        {
            // Example: document "a1" in database "db" with status Current gives "a1 (db):
            // Current".
            return string.Format("{0} ({1}): {2}", DocumentID, DatabaseID, DocumentStatus);
        }
    }
}
