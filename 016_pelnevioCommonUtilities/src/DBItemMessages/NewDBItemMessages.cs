using GalaSoft.MvvmLight.Messaging;
using pelnevio.Common.Logging;
using pelnevio.Common.Utilities;
using pelnevio.Common.Utilities.Json;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using NLog;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;

namespace pelnevio.Common.Utilities.DBItemMessages
{
    /// <summary>
    /// Backing factory for all IDBItem classes
    /// </summary>
    /// <typeparam name="T">Mandatory, you should supply a IDBItem-class as T</typeparam>
    public abstract class DBItemFactory<T> where T : IDBItem
    {
        /// <summary>
        /// Method for construction of synchronous usage
        /// </summary>
        /// <param name="doc">DocumentInfo envelope for data stored in database</param>
        /// <returns>constructed IDBItem of Type T</returns>
        public delegate T DBItemFactoryDelegate(DocumentInfo doc);

        /// <summary>
        /// Method for construction of asynchronous usage
        /// </summary>
        /// <param name="doc">DocumentInfo envelope for data stored in database</param>
        /// <returns>Task that constructs a IDBItem of Type T</returns>
        public delegate Task<T> DBItemFactoryDelegateAsync(DocumentInfo doc);

        /// <summary>
        /// Method for construction of completely new Items of Type T
        /// </summary>
        /// <returns>constructed IDBItem of Type T</returns>
        public delegate T DBItemScaffoldFactoryDelegate(DatabaseObjectIdentity id);

        /// <summary>
        /// Method for construction of completely new Items of Type T
        /// </summary>
        /// <returns>Task that constructs a IDBItem of Type T</returns>
        public delegate Task<T> DBItemScaffoldFactoryDelegateAsync(DatabaseObjectIdentity id);

        /// <summary>
        /// Method for construction of Items of Type T with missing data
        /// </summary>
        /// <returns>constructed IDBItem of Type T</returns>
        public delegate T DBItemMissingFactoryDelegate(string docid);

        /// <summary>
        /// Returns the internal constructor as asynchronous delegate
        /// </summary>
        public DBItemFactoryDelegateAsync CreateAsync
        {
            get
            {
                // Each read creates a new delegate bound to this instance, so an override of
                // _FactoryFunctionAsync in a subclass is the one that gets called.
                return new DBItemFactoryDelegateAsync(_FactoryFunctionAsync);
            }
        }

        /// <summary>
        /// Internal backing method for asynchronous construction, simply calls its synchronous version
        /// </summary>
        /// <param name="doc"></param>
        /// <returns></returns>
        /// <remarks>Override this if you have some kind of asynchronous method to construct a DBItem from a DocumentInfo object</remarks>
        protected virtual Task<T> _FactoryFunctionAsync(DocumentInfo doc)
        {
            // The synchronous factory runs on a thread-pool thread; any exception it throws,
            // including NotImplementedException, surfaces only when the returned task is awaited.
            return Task.Run(() => { return _FactoryFunction(doc); });
        }

        /// <summary>
        /// Construct an item of Type from a supplied DocumentInfo object
        /// </summary>
        /// <param name="doc">DocumentInfo envelope for supplied data</param>
        /// <returns></returns>
        /// <remarks>You have to override this in your implementation</remarks>
        protected virtual T _FactoryFunction(DocumentInfo doc)
        {
            // Derived factories must override this or _FactoryFunctionAsync, otherwise every
            // synchronous or default asynchronous construction throws.
            throw new NotImplementedException();
        }

        /// <summary>
        /// Create an item specific to this Type that represents a data inconsitency
        /// </summary>
        /// <param name="info"></param>
        /// <returns></returns>
        public abstract T CreateFaultyItem(FaultInformation info);

        /// <summary>
        /// Use this to create and check an item for faulty data in its supplied DocumentInfo
        /// </summary>
        public class FaultInformation
        {
            public Exception Exception { get; set; }
            public string MissingDocumentID { get; set; }
            public string MissingDatabaseID { get; set; }
        }
    }
    /// <summary>
    /// Base class for all all messages going out to clients
    /// </summary>
    public abstract class DBMessageBase
    {
        protected static IMessenger _Messenger;
        private static readonly LogService log = new LogService(LogManager.GetCurrentClassLogger());
        protected static IMessenger Messenger
        {
            get
            {
                // Falls back lazily to the MVVM Light default messenger, so Messenger is never
                // null here unless Init later stores null.
                if (_Messenger is null)
                {
                    _Messenger = GalaSoft.MvvmLight.Messaging.Messenger.Default;
                }
                return _Messenger;
            }
        }

        public static void Init(IMessenger msgMessenger)
        {
            // Replaces the messenger for all message classes at once because the field is static;
            // passing null makes the next read fall back to the default messenger again.
            _Messenger = msgMessenger;
        }

        protected static void SendNow<T>(T msg) where T : DBMessageBase
        {
            try
            {
                // The argument array is built by a lambda, so ToString only runs when debug
                // logging is enabled.
                log.Debug("Sending {0}", () => new object[] { msg.ToString() });
                // Messenger always returns a non-null value, so the else branch is reached only if
                // the getter's fallback yields null.
                if (Messenger is object)
                {
                    Messenger.Send(msg);
                }
                else
                {
                    log.Trace("DBItemMessage not sent - no messenger defined");
                }
            }
            catch (Exception ex)
            {
                // Send failures, including exceptions thrown by recipient callbacks, are logged
                // and swallowed so the sender never sees them.
                log.Warn(ex, "DBItemMessage could not be sent");
            }
        }

        protected static void SendNow<T>(T msg, string token) where T : DBMessageBase
        {
            try
            {
                if (Messenger is object)
                {
                    Messenger.Send(msg, token);
                }
                else
                {
                    log.Trace("DBItemMessage not sent - no messenger defined");
                }
            }
            catch (Exception ex)
            {
                log.Warn(ex, "DBItemMessage could not be sent");
            }
        }

        protected static void SendNow<T>(T msg, IEnumerable<string> tokens) where T : DBMessageBase
        {
            try
            {
                if (Messenger is object)
                {
                    // Sends once per token in order; an exception on one token stops the remaining
                    // tokens, and a null token list also ends in the catch.
                    foreach (string token in tokens)
                    {
                        Messenger.Send(msg, token);
                    }
                }
                else
                {
                    log.Trace("DBItemMessage not sent - no messenger defined");
                }
            }
            catch (Exception ex)
            {
                log.Warn(ex, "DBItemMessage could not be sent");
            }
        }
    }
    /// <summary>
    /// Base class for all all messages concerning DBItems
    /// </summary>
    public abstract class DBItemMessageBase : DBMessageBase
    {
        public enum Origins
        { Undefined = 0, Local, Remote }
        public enum Actions
        { Undefined = 0, Discovered, DataRequested, NewDataLoaded, UpdatedDataLoaded, DataChanged, Deleted, Archived, Saved }
        public enum Stati
        { Undefined = 0, Success, Failure, Canceled }

        // GUID-String
        public string DocumentID;

        // all Payload
        public object PayloadData;

        // type of message
        public Actions Action = Actions.Undefined;

        // status of message
        public Stati Status = Stati.Undefined;

        // origin of message
        public Origins Origin = Origins.Undefined;

        private static readonly LogService Log = new LogService(LogManager.GetCurrentClassLogger());

        public override string ToString()
        {
            return string.Format("{0}: {1} - {2} {3} {4}", GetType().FullName, DocumentID, Action, Status, Origin);
        }



        /// <summary>
        /// Returns false instead of throwing when registration fails, for example when item or its
        /// CurrentID is null.
        /// </summary>
        protected static bool RegisterDBItem<T>(IDBItem item, IMessenger specificMessenger, Action<T> callback) where T : DBItemMessageBase
        {
            var _retVal = false;
            try
            {
                if (specificMessenger is null)
                    specificMessenger = Messenger;

                // Uses the document ID as the token, so only messages sent with that same ID reach
                // this item; false asks for a strong reference to the callback.
                specificMessenger.Register<T>(item, item.CurrentID.DocumentID, callback, false);
                _retVal = true;
            }
            catch (Exception ex)
            {
                Log.Warn(ex, "Could not Register Message");
                _retVal = false;
            }
            return _retVal;
        }

        /// <summary>
        /// Create a DBItemMessage
        /// </summary>
        protected DBItemMessageBase(string documentID, Actions action, Stati status, Origins origin, object payloadData)
        {
            DocumentID = documentID;
            PayloadData = payloadData;

            Action = action;
            Status = status;
            Origin = origin;
        }

        /// <summary>
        /// Create a DBItemMessage
        /// </summary>
        protected DBItemMessageBase(string documentID, Actions action, Stati status, Origins origin)
        {
            DocumentID = documentID;
            Action = action;
            Status = status;
            Origin = origin;
        }
    }

    /// <summary>
    /// Internal container for all database item-related data
    /// </summary>
    public class DocumentInfo
    {
        private JObject _Data;
        /// <summary>
        /// The JSON data to be persisted
        /// </summary>
        public JObject Data
        {
            get
            {
                return _Data;
            }
            set
            {
                _Data = value;
            }
        }

        private MetaInformationBase _Info;
        private string _DatabaseID;
        private long _Timestamp;
        private DatabaseObjectIdentity _CurrentID;

        /// <summary>
        /// Meta information about the data to be persisted
        /// </summary>
        public MetaInformationBase Info
        {
            get
            {
                return _Info;
            }
            set
            {
                _Info = value;
            }
        }

        /// <summary>
        /// Database this document info item will be persisted to
        /// </summary>
        public string DatabaseID
        {
            get
            {
                return _DatabaseID;
            }
            set
            {
                _DatabaseID = value;
            }
        }

        /// <summary>
        /// Save timestamp
        /// </summary>
        public long Timestamp
        {
            get
            {
                return _Timestamp;
            }
        }

        /// <summary>
        /// this document info did not load data and is missing
        /// </summary>
        public readonly bool IsMissing;

        public DocumentInfo()
        {
            IsMissing = false;

        }

        public DocumentInfo(string id)
        {
            IsMissing = false;
            // A document created from a bare ID has no loaded data, so it is marked missing and
            // Data stays null.
            IsMissing = true;
            _CurrentID = new DatabaseObjectIdentity() { DocumentID = id };
        }

        public DocumentInfo(DatabaseObjectIdentity id)
        {
            IsMissing = false;
            _CurrentID = id;
            // A new identity starts with an empty JSON object rather than null, so callers can add
            // fields at once.
            Data = new JObject();
        }

        public DocumentInfo(DatabaseObjectIdentity id, JObject data)
        {
            IsMissing = false;
            _CurrentID = id;
            Data = data;
        }

        /// <summary>
        /// Gather all DocumentIDs of this document in a object
        /// </summary>
        public DatabaseObjectIdentity CurrentID
        {
            get
            {
                // Built from DatabaseID, Info and Timestamp only on first read and then cached, so
                // later changes to Info do not show here; a null Info at that first read throws.
                if (_CurrentID == null)

                {
                    _CurrentID = new DatabaseObjectIdentity
                    {
                        DatabaseID = DatabaseID,
                        DefinitionID = Info.DefinitionID,
                        DocumentStatus = Info.DocumentStatus,
                        Timestamp = Timestamp,
                        DocumentID = Info.DocumentID
                    };
                }

                return _CurrentID;
            }
        }
    }

    /// <summary>
    /// This is what the document database eats
    /// </summary>
    public class TodoDbDocument
    {
        private JObject __INF;
        private JObject __DAT;

        // information MUST start with _/_
        public JObject _INF
        {
            get
            {
                return __INF;
            }

            set
            {
                __INF = value;
            }
        }

        // other stuff MUST start with _
        public JObject _DAT
        {
            get
            {
                return __DAT;
            }

            set
            {
                __DAT = value;
            }
        }

        public TodoDbDocument()
        {
        }

        public TodoDbDocument(DocumentInfo info)
        {
            _DAT = info.Data;
            // Serializes the meta information as JSON; a null Info makes JObject.FromObject throw.
            _INF = JObject.FromObject(info.Info);
        }

        public DocumentInfo ToDocInfo()
        {
            var _retVal = new DocumentInfo();
            // No ID specified
            _retVal.Info = _INF.ToObject<MetaInformation>();
            _retVal.Data = _DAT;
            return _retVal;
        }

        public override string ToString()
        {
            // Serializes the whole document, including both JSON parts, through Json.NET.
            return JsonConvert.SerializeObject(this);
        }
    }

}
