/*
 * Defines the metadata record kept with a stored document. MetaInformationBase holds document,
 * definition and project IDs, status, classes, version and timestamp. MetaInformation adds a
 * partition key, a PacketStamp recording user, client and access point, and a type name. Its
 * item-based constructor copies the item's metadata and attaches the stamp. Both MetaInformation
 * and PacketStamp are marked Serializable.
 */
using System;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using pelnevio.Common.Utilities.DBItemMessages;
using System.Collections.Generic;


namespace pelnevio.Common.Utilities.Json
{
    public class MetaInformationBase
    {
        private string _DocumentID;
        private string _DefinitionID;
        private List<string> _Classes;
        private DocumentStati _DocumentStatus;
        private string _ProjectID;
        private string _Version;
        private long _Timestamp;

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

        public List<string> Classes
        {
            get
            {
                return _Classes;
            }

            set
            {
                _Classes = value;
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

        public string ProjectID
        {
            get
            {
                return _ProjectID;
            }

            set
            {
                _ProjectID = value;
            }
        }

        public string Version
        {
            get
            {
                return _Version;
            }

            set
            {
                _Version = value;
            }
        }

        public long Timestamp
        {
            get
            {
                return _Timestamp;
            }
            set
            {
                _Timestamp = value;
            }
        }
    }

    [Serializable()]
    public class MetaInformation : MetaInformationBase
    {
        private string _PartitionKey;
        private PacketStamp _Stamp;
        private string _DotNetType;
        public MetaInformation()
        {
        }

        /// <summary>
        /// Copies the item's metadata field by field; Timestamp and DotNetType are not taken over
        /// and stay at their defaults, 0 and null.
        /// </summary>
        public MetaInformation(IDBItem item, PacketStamp stamp)
        {
            // A null item throws here, before any field is set.
            var metaInfo = item.GetMetaInfo();
            DocumentID = metaInfo.DocumentID;
            DefinitionID = metaInfo.DefinitionID;
            DocumentStatus = metaInfo.DocumentStatus;
            ProjectID = metaInfo.ProjectID;
            // Only the list reference is assigned, so this record and the item's metadata share
            // one list, and edits through either are visible in both.
            Classes = metaInfo.Classes;
            Version = metaInfo.Version;
            Stamp = stamp;
            // PartitionKey takes DocumentID's value at construction; later changes to DocumentID
            // do not update it.
            PartitionKey = DocumentID;
            metaInfo = null;
        }

        public string PartitionKey
        {
            get
            {
                return _PartitionKey;
            }

            set
            {
                _PartitionKey = value;
            }
        }

        public PacketStamp Stamp
        {
            get
            {
                return _Stamp;
            }

            set
            {
                _Stamp = value;
            }
        }

        public string DotNetType
        {
            get
            {
                return _DotNetType;
            }

            set
            {
                _DotNetType = value;
            }
        }
    }
    [Serializable()]
    public class PacketStamp
    {
        /// <summary>
        /// Plain public fields, all null until assigned, since the constructor sets nothing.
        /// </summary>
        public string UserID;
        public string ClientID;
        public string AccessPoint;
        public PacketStamp()
        {
        }

    }

}
