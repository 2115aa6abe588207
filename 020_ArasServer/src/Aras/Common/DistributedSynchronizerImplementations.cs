/*
 * Coordinates named values that are stored once and shared, each keyed by an AtomicAction.
 * DistributedSynchronizerFactory picks one implementation per storage id from the type attribute
 * of the Cache-Service config element. The two database-backed types lock a variable with a
 * database application lock. A null from Acquire means the lock is held until Release writes the
 * value, unlocks and commits. InProcessDistributedSynchronizer only reads and writes the supplied
 * storage. ActualSince and LifeTime decide when a stored value counts as stale and must be
 * produced again.
 */
namespace Aras.Common
{
    using System;
    using System.Collections.Concurrent;
    using System.Diagnostics.CodeAnalysis;
    using System.IO;
    using System.Xml;
    using Aras.Server;
    using Aras.Server.Core;
    using Aras.Server.Security;

    /// <summary>
    /// Keeps per-action state in locker between Acquire and Release. Both methods index
    /// locker[action] directly, so GetLockObject must have added that action first, or the indexer
    /// throws KeyNotFoundException.
    /// </summary>
    internal class DbDistributedSynchronizer : DistributedSynchronizer, IDistributedSynchronizer
    {
        private readonly ConcurrentDictionary<AtomicAction, VariableOperationHolder> locker
             = new ConcurrentDictionary<AtomicAction, VariableOperationHolder>();

        /// <summary>
        /// Shared by all actions on this instance, so it records only whether the most recent
        /// StartDbUpdate opened a transaction.
        /// </summary>
        private bool ownDbTransaction;

        /// <summary>
        /// Begins a transaction only when none is active, then takes an exclusive application lock
        /// named after the variable. sp_getapplock with its default transaction owner holds that
        /// lock until the transaction ends or sp_releaseapplock runs, so a second caller for the
        /// same name blocks here.
        /// </summary>
        private void StartDbUpdate(CallContext cco, string varName)
        {
            this.ownDbTransaction = !cco.DB.InnDatabase.HasActiveTransaction;
            if (this.ownDbTransaction)
            {
                cco.DB.InnDatabase.BeginTransaction();
            }

            var parameters = new InnovatorDBCommandParameterCollection();
            parameters.Add("@NAME", InnovatorDataType.string_, varName);
            cco.DB.InnDatabase.ExecuteSQL("exec sp_getapplock @name, 'Exclusive'", parameters);
        }

        /// <summary>
        /// Overload that drops the timestamp; GetValue uses it because it does no staleness check.
        /// </summary>
        private string GetVariable(CallContext cco, string varName, string id)
        {
            DateTime dummy;
            return this.GetVariable(cco, varName, id, out dummy);
        }

        /// <summary>
        /// Base read goes through Utilities.GetVarValue with the call's cache and passes back the
        /// timestamp it reports. ProtectedDbDistributedSynchronizer overrides this to read the
        /// protected table.
        /// </summary>
        protected virtual string GetVariable(CallContext cco, string varName, string id, out DateTime actual)
        {
            return Utilities.GetVarValue(cco.Cache, varName, id, null, out actual);
        }

        /// <summary>
        /// Returns a stored value that can be used as is, or null after taking the database lock,
        /// in which case Release must write a value. The Administrators identity is granted for the
        /// duration only when a permission context exists, and it is revoked in finally only if the
        /// grant succeeded.
        /// </summary>
        [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "1")]
        public override object Acquire(AtomicAction action, IStorage context)
        {
            var cco = (CallContext)context.GetCallContext();
            var ad = false;
            Identity administrator = null;
            try
            {
                administrator = Identity.GetByName("Administrators", cco);
                ad = Aras.Server.Security.Permissions.Current != null && Aras.Server.Security.Permissions.GrantIdentity(administrator);
                var varName = action.ToString();
                // GetUpdateKind decides from the action alone whether it needs rewriting. For
                // Update, the copy in storage is removed before the read below.
                var operation = GetUpdateKind(action);
                if (operation == VariableOperation.Update)
                {
                    this.ClearCache(varName, context);
                }

                DateTime actual;
                var result = this.GetVariable(cco, varName, VarNameToId(varName), out actual);
                // DateTime.MinValue equals default(DateTime). GetVarValue reports it on a storage
                // hit or a missing row, so those cases leave ActualSince unchanged.
                if (actual != default(DateTime))
                {
                    ActualSince[varName] = actual;
                }

                // Example: with a LifeTime of 60 minutes and a value stamped 70 minutes ago, the
                // difference exceeds LifeTime, so ResetCache rereads it. The action switches to
                // Update and locks only if that reread also returns null.
                if (ActualSince.ContainsKey(varName) && DateTime.UtcNow - ActualSince[varName] > LifeTime)
                {
                    result = this.ResetCache(varName, context) as string;
                    if (result == null)
                    {
                        locker[action].Operation = VariableOperation.Update;
                        // OwnDbTransaction is captured before StartDbUpdate opens a transaction.
                        // It is true only when no outer transaction existed, and Release commits
                        // only then.
                        locker[action].OwnDbTransaction = !cco.DB.InnDatabase.HasActiveTransaction;
                        this.StartDbUpdate(cco, varName);
                        return null;
                    }
                }

                // With a usable value, any operation other than Update returns it without locking.
                // Update still locks, so Release rewrites the value.
                if (result != null)
                {
                    locker[action].Operation = operation;
                    if (operation == VariableOperation.Update)
                    {
                        locker[action].OwnDbTransaction = !cco.DB.InnDatabase.HasActiveTransaction;
                        this.StartDbUpdate(cco, varName);
                    }
                    return result;
                }

                // No stored value: Create makes Release pass add = true, so a new variable is
                // inserted, and null is returned with the lock held.
                locker[action].Operation = VariableOperation.Create;
                locker[action].OwnDbTransaction = !cco.DB.InnDatabase.HasActiveTransaction;
                this.StartDbUpdate(cco, varName);
            }
            finally
            {
                if (ad)
                {
                    Aras.Server.Security.Permissions.RevokeIdentity(administrator);
                }
            }

            return null;
        }

        /// <summary>
        /// Completes an Acquire that took the lock. It writes value, stamps ActualSince with the
        /// current UTC time, releases the application lock, commits only a transaction Acquire
        /// opened, then resets the holder. value must be non-null, since its ToString result is
        /// what gets stored.
        /// </summary>
        [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "1")]
        [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "2")]
        public void Release(AtomicAction action, IStorage context, object value)
        {
            var cco = (CallContext)context.GetCallContext();
            // UseExisting means no lock was taken, so there is nothing to write or release. A
            // repeated Release also returns here, because the holder is reset to UseExisting at
            // the end.
            if (locker[action].Operation == VariableOperation.UseExisting)
            {
                return;
            }

            var ad = false;
            Identity administrator = null;
            try
            {
                administrator = Identity.GetByName("Administrators", cco);
                ad = Aras.Server.Security.Permissions.Current != null && Aras.Server.Security.Permissions.GrantIdentity(administrator);
                var varName = action.ToString();
                var id = VarNameToId(varName);
                SetVariable(id, varName, value.ToString(), locker[action].Operation == VariableOperation.Create, cco);
                ActualSince[varName] = DateTime.UtcNow;
                var parameters = new InnovatorDBCommandParameterCollection();
                parameters.Add("@NAME", InnovatorDataType.string_, varName);
                cco.DB.InnDatabase.ExecuteSQL("exec sp_releaseapplock @name", parameters);
                if (locker[action].OwnDbTransaction && cco.DB.InnDatabase.HasActiveTransaction)
                {
                    cco.DB.InnDatabase.CommitTransaction();
                }

                // Drops whatever SetVariable placed in storage under the mapped id, so the next
                // read goes through GetVariable again.
                this.ClearCache(varName, context);
                locker[action].Operation = VariableOperation.UseExisting;
            }
            finally
            {
                if (ad)
                {
                    Aras.Server.Security.Permissions.RevokeIdentity(administrator);
                }
            }
        }

        /// <summary>
        /// Writes through Variables.SetVariable; ProtectedDbDistributedSynchronizer overrides this
        /// to write the protected table.
        /// </summary>
        protected virtual void SetVariable(string id, string varName, string value, bool add, CallContext cco)
        {
            Variables.SetVariable(id, varName, value, add, cco);
        }

        /// <summary>
        /// Actions whose update kind is not UseExisting have their stored copy removed before every
        /// read. No lock is taken and staleness is not checked.
        /// </summary>
        public object GetValue(AtomicAction action, IStorage context)
        {
            if (context == null)
            {
                throw new ArgumentNullException("context");
            }

            #region invalidation

            var varName = action.ToString();
            if (GetUpdateKind(action) != VariableOperation.UseExisting)
            {
                ClearCache(varName, context);
            }

            #endregion

            return GetVariable((CallContext)context.GetCallContext(), varName, VarNameToId(varName));
        }

        /// <summary>
        /// Reads any variable by name without invalidation. Names other than the two mapped actions
        /// serve as their own id.
        /// </summary>
        public object GetValue(string key, IStorage context)
        {
            if (context == null)
            {
                throw new ArgumentNullException("context");
            }

            return GetVariable((CallContext)context.GetCallContext(), key, VarNameToId(key));
        }

        public void PutValue(string key, IStorage context, object value)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Returns the same holder instance on every call for an action. A new holder starts as
        /// UseExisting, so a Release before any Acquire does nothing.
        /// </summary>
        public object GetLockObject(AtomicAction action)
        {
            return this.locker.GetOrAdd(
                action,
                a => new VariableOperationHolder { Operation = VariableOperation.UseExisting });
        }

        /// <summary>
        /// Rereads with storage cleared and returns null when the value is older than LifeTime.
        /// ActualSince only moves forward here, so an older database stamp never replaces a newer
        /// one set by Release. When nothing is found, actual is DateTime.MinValue, so a key first
        /// seen here is measured from that stamp.
        /// </summary>
        public override object ResetCache(string key, IStorage context)
        {
            this.ClearCache(key, context);
            DateTime actual;
            var value = this.GetVariable(
                (CallContext)context.GetCallContext(),
                key,
                VarNameToId(key),
                out actual);
            if (!ActualSince.ContainsKey(key) || actual > ActualSince[key])
            {
                ActualSince[key] = actual;
            }

            if (DateTime.UtcNow - ActualSince[key] > LifeTime)
            {
                return null;
            }

            return value;
        }

        /// <summary>
        /// Maps the CreatePrivateKey and CountLicenses action names to fixed ids and passes every
        /// other name through unchanged. Storage entries are keyed by this mapped id.
        /// </summary>
        protected static string VarNameToId(string name)
        {
            if (name == AtomicAction.CreatePrivateKey.ToString())
            {
                return "83DECDA1E04E4505B28B17658AD1D934";
            }

            if (name == AtomicAction.CountLicenses.ToString())
            {
                return "240291675754464CB9E0288C17D8A02B";
            }

            return name;
        }

        internal override void ClearCache(string key, IStorage context)
        {
            context.RemoveObject(VarNameToId(key));
        }

        /// <summary>
        /// Operation tells Release whether to skip, insert or update; OwnDbTransaction tells it
        /// whether to commit.
        /// </summary>
        private class VariableOperationHolder
        {
            public VariableOperation Operation { get; set; }

            public bool OwnDbTransaction { get; set; }
        }
    }

    /// <summary>
    /// Stores variables in the [protected].[VARIABLE] table, with the call's storage as a read
    /// cache in front of it. Writes run as the secured database user.
    /// </summary>
    internal class ProtectedDbDistributedSynchronizer : DbDistributedSynchronizer
    {
        protected override void SetVariable(string id, string varName, string value, bool add, CallContext cco)
        {
            SetVarValue(id, varName, value, add, cco);
        }

        /// <summary>
        /// Null, empty or whitespace values throw ArgumentException before storage or the database
        /// is touched. The cached copy is removed before the write and set after it, so a failing
        /// statement leaves no entry under id, and StopExecuteAsSecuredUser still runs in finally.
        /// add inserts a new row; otherwise the row matching both ID and NAME is updated.
        /// CREATED_ON gets the current UTC time in both cases.
        /// </summary>
        internal static void SetVarValue(string id, string varName, string value, bool add, CallContext cco)
        {
            if (string.IsNullOrWhiteSpace(value))
            {
                throw new ArgumentException("Value can't be null", "value");
            }

            DistributedSynchronizerHelper.GetStorage(cco).RemoveObject(id);
            cco.DB.InnDatabase.BeginExecuteAsSecuredUser();
            try
            {
                var parameters = new InnovatorDBCommandParameterCollection();
                parameters.Add("@ID", InnovatorDataType.string_, id);
                parameters.Add("@NAME", InnovatorDataType.string_, varName);
                parameters.Add("@VALUE", InnovatorDataType.string_, value);
                parameters.Add("@CREATED_ON", InnovatorDataType.date_, DateTime.UtcNow);
                cco.DB.InnDatabase.ExecuteSQL(
                        !add ? "update [protected].[VARIABLE] set VALUE = @value, CREATED_ON = @created_on where ID = @id AND NAME = @name" :
                            "insert into [protected].[VARIABLE] (ID, NAME, VALUE, CREATED_ON) values (@id, @name, @value, @created_on)",
                        parameters);
            }
            finally
            {
                cco.DB.InnDatabase.StopExecuteAsSecuredUser();
            }

            DistributedSynchronizerHelper.GetStorage(cco).SetObject(id, value);
        }

        protected override string GetVariable(CallContext cco, string varName, string id, out DateTime actual)
        {
            return GetVarValue(cco, varName, out actual);
        }

        /// <summary>
        /// Looks in storage under the mapped id first; a hit returns with actual left at
        /// DateTime.MinValue. On a miss it selects by NAME only and uses the first row: CREATED_ON
        /// becomes actual, and a DBNull VALUE returns null. No row also gives null. The database
        /// result is not put into storage here.
        /// </summary>
        internal static string GetVarValue(CallContext cco, string varName, out DateTime actual)
        {
            actual = DateTime.MinValue;
            var value = DistributedSynchronizerHelper.GetStorage(cco).GetObject(VarNameToId(varName));
            if (value != null)
                return value.ToString();
            var parameters = new InnovatorDBCommandParameterCollection();
            parameters.Add("@name", InnovatorDataType.string_, varName);
            using (var ds = cco.DB.InnDatabase.ExecuteSelectCommand("select VALUE, CREATED_ON from [protected].[VARIABLE] where NAME = @name", parameters, DbAccessSecurityLevel.Md5ReadEnabled))
            {
                if (!ds.Eof)
                {
                    actual = System.Convert.ToDateTime(ds["CREATED_ON"], System.Globalization.CultureInfo.InvariantCulture);
                    value = ds["VALUE"];
                    return value != DBNull.Value ? value.ToString() : null;
                }
            }

            return null;
        }

        /// <summary>
        /// Removes by the mapped id that SetVarValue caches under.
        /// </summary>
        internal override void ClearCache(string key, IStorage context)
        {
            context.RemoveObject(VarNameToId(key));
        }
    }

    /// <summary>
    /// Holds one synchronizer per storage id for the whole process.
    /// </summary>
    internal static class DistributedSynchronizerFactory
    {
        private static readonly ConcurrentDictionary<string, IDistributedSynchronizer> distributedSynchronizers
            = new ConcurrentDictionary<string, IDistributedSynchronizer>();

        internal const string DbVarTypeName = "db_var";
        internal const string DbProtectedTypeName = "db_protected";
        internal const string InProcessTypeName = "in_proc";

        internal const string ConfigNodeName = "Cache-Service";
        internal const string ConfigTypeAttributeName = "type";
        internal const string ConfigInnovatorInstanceCountAttributeName = "innovator_instance_count";

        /// <summary>
        /// Returns null when the storage has no id. Under a race, GetOrAdd may run Create more than
        /// once, but only one instance is stored and returned for each id.
        /// </summary>
        public static IDistributedSynchronizer GetSynchronizer(IStorage context)
        {
            var instanceId = GetInstanceId(context);
            if (instanceId == null)
                return null;

            return distributedSynchronizers.GetOrAdd(instanceId, Create);
        }

        internal static XmlAttribute GetTypeAttribute()
        {
            return GetConfigAttribute(ConfigTypeAttributeName);
        }

        /// <summary>
        /// Returns null when the config XML cannot be parsed, the Cache-Service element is absent,
        /// or it lacks the attribute.
        /// </summary>
        internal static XmlAttribute GetConfigAttribute(string attributeName)
        {
            XmlNode cacheElement = null;
            try
            {
                cacheElement = Server.Core.InnovatorServerConfig.GetServerConfig().GetXmlConfig().SelectSingleNode(@"/Innovator/Cache-Service");
            }
            catch (XmlException)
            {
                return null;
            }

            return cacheElement == null ? null : cacheElement.Attributes[attributeName];
        }

        internal static string GetConfigValue(string attributeName)
        {
            var attr = GetConfigAttribute(attributeName);
            return attr != null ? attr.Value : null;
        }

        /// <summary>
        /// instanceId is ignored: every storage id gets a new instance of the configured type
        /// through its parameterless constructor.
        /// </summary>
        public static IDistributedSynchronizer Create(string instanceId)
        {
            return (IDistributedSynchronizer)Activator.CreateInstance(GetConfiguredType());
        }

        /// <summary>
        /// A FileNotFoundException, a missing attribute or an unknown value all fall back to
        /// ProtectedDbDistributedSynchronizer. Example: type="in_proc" gives
        /// InProcessDistributedSynchronizer, type="db_var" gives DbDistributedSynchronizer, and any
        /// other text gives the protected default.
        /// </summary>
        public static Type GetConfiguredType()
        {
            string type = null;
            try
            {
                type = GetConfigValue(ConfigTypeAttributeName);
            }
            catch (FileNotFoundException)
            {
            }

            switch (type)
            {
                case DbProtectedTypeName:
                    return typeof(ProtectedDbDistributedSynchronizer);
                case DbVarTypeName:
                    return typeof(DbDistributedSynchronizer);
                case InProcessTypeName:
                    return typeof(InProcessDistributedSynchronizer);
                default:
                    return typeof(ProtectedDbDistributedSynchronizer);
            }
        }

        /// <summary>
        /// The next GetSynchronizer call builds fresh instances, so the per-action holders of the
        /// old ones are gone.
        /// </summary>
        public static void Clear()
        {
            distributedSynchronizers.Clear();
        }

        /// <summary>
        /// context must be non-null; its StorageId is the key into distributedSynchronizers.
        /// </summary>
        [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "0")]
        public static string GetInstanceId(IStorage context)
        {
            return context.StorageId;
        }
    }

    internal static class DistributedSynchronizerHelper
    {
        /// <summary>
        /// Null gives null, a CallContext gives its Cache, and any other context is used only if it
        /// implements IStorage, otherwise null.
        /// </summary>
        public static IStorage GetStorage(this BaseCallContext cco)
        {
            if (cco == null)
            {
                return null;
            }

            var callContext = cco as CallContext;
            if (callContext != null)
            {
                return callContext.Cache;
            }

            return cco as IStorage;
        }
    }

    /// <summary>
    /// Keeps each action's value in the supplied storage under the action name, with no database,
    /// lock or staleness check. Acquire returns the current value, which is null when none was
    /// stored, and Release writes a value back.
    /// </summary>
    internal class InProcessDistributedSynchronizer : DistributedSynchronizer, IDistributedSynchronizer
    {
        private readonly ConcurrentDictionary<AtomicAction, object> locker = new ConcurrentDictionary<AtomicAction, object>();

        public override object Acquire(AtomicAction action, IStorage context)
        {
            return GetValue(action.ToString(), context);
        }

        public void Release(AtomicAction action, IStorage context, object value)
        {
            if (context == null)
            {
                throw new ArgumentNullException("context");
            }

            context.SetObject(action.ToString(), value);
        }

        public object GetValue(AtomicAction action, IStorage context)
        {
            if (context == null)
            {
                throw new ArgumentNullException("context");
            }

            return context.GetObject(action.ToString());
        }

        public object GetValue(string key, IStorage context)
        {
            if (context == null)
            {
                throw new ArgumentNullException("context");
            }

            return context.GetObject(key);
        }

        public void PutValue(string key, IStorage context, object value)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Returns one plain object per action, created on first request and the same instance on
        /// every later call.
        /// </summary>
        public object GetLockObject(AtomicAction action)
        {
            return locker.GetOrAdd(action, CreateLockObject);
        }

        private object CreateLockObject(AtomicAction action)
        {
            return new object();
        }
    }
}
