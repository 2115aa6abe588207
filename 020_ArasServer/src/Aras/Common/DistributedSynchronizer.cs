/*
 * Provides the base for synchronizers whose derived classes implement Acquire for an AtomicAction
 * against an IStorage context. The generic Acquire turns that result into a nullable int.
 * GetUpdateKind maps an action to a VariableOperation, and ResetCache and ClearCache remove a
 * keyed object from the storage. LifeTime and ActualSince are static, so every derived class
 * shares their values.
 */
using System;
using System.Collections.Concurrent;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.Security.Principal;

namespace Aras.Common
{
    internal abstract class DistributedSynchronizer
    {
        public static TimeSpan DefaultLifeTime = TimeSpan.MaxValue;
        public static TimeSpan LifeTime = DefaultLifeTime;

        protected static ConcurrentDictionary<string, DateTime> ActualSince = new ConcurrentDictionary<string, DateTime>();

        public abstract object Acquire(AtomicAction action, IStorage context);

        public T? Acquire<T>(AtomicAction action, IStorage context)
            where T : struct
        {
            // Only int is accepted; any other struct type throws before the storage is touched.
            if (!(typeof(T) == typeof(int)))
            {
                throw new NotImplementedException(string.Format(CultureInfo.InvariantCulture, "Type {0} is not supported", typeof(T).Name));
            }

            var value = Acquire(action, context);
            if(value == null)
            {
                return null;
            }

            int valueAsInt = 0;
            // The raw result is parsed through its string form, so 42 or "42" yields 42, while
            // text such as "abc" yields null rather than an exception.
            if (int.TryParse(value.ToString(), out valueAsInt))
            {
                object valueAsTRefType = (int)valueAsInt;
                return (T)valueAsTRefType;
            }
            return null;
        }

        protected static VariableOperation GetUpdateKind(AtomicAction action)
        {
            switch (action)
            {
                case AtomicAction.CountLicenses:
                    return VariableOperation.Update;
                default:
                    return VariableOperation.UseExisting;
            }
        }

        public virtual object ResetCache(string key, IStorage context)
        {
            if (context == null)
            {
                throw new ArgumentNullException("context");
            }
            context.RemoveObject(key);
            return null;
        }

        internal virtual void ClearCache(string key, IStorage context)
        {
            ResetCache(key, context);
        }
    }
}
