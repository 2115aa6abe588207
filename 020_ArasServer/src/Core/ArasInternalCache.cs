/*
 * Keeps string-keyed values with an expiry time in a Hashtable, guarded by one lock object that
 * Add, Remove, Item and a timer sweep all share. The timer fires one second after construction and
 * then every second, dropping entries whose ExpiredOn is earlier than DateTime.Now. Item does not
 * check expiry, so an expired entry stays readable until the next sweep. Dispose stops the timer
 * but leaves stored entries in place.
 */
using System;
using System.Collections;
using System.Threading;
using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{
	internal class ArasInternalCache : IDisposable
	{
		internal class CacheEntry
		{
			public object Value;
			public DateTime ExpiredOn;

			public CacheEntry(object value, DateTime expiredOn)
			{
				this.Value = value;
				this.ExpiredOn = expiredOn;
			}
		}

		internal ArasInternalCache()
		{
			this._h = new Hashtable();
			this._timer2UpdateCache = new Timer(new TimerCallback(this.MemoryStatusTimerCallback), null, 1000, 1000);
			this._lockedObj = new object();
		}

		internal void Add(string key, object value, DateTime expiredOn)
		{
			Monitor.Enter(this._lockedObj);
			try
			{
				// Hashtable.Add throws on an existing key, so the old entry is removed first;
				// adding a key twice keeps only the newer value and expiry.
				if (this._h.ContainsKey(key))
				{
					this._h.Remove(key);
				}

				this._h.Add(key, new CacheEntry(value, expiredOn));
			}
			finally
			{
				Monitor.Exit(this._lockedObj);
			}
		}

		internal void Remove(string key)
		{
			Monitor.Enter(this._lockedObj);
			try
			{
				if (this._h.ContainsKey(key))
				{
					this._h.Remove(key);
				}
			}
			finally
			{
				Monitor.Exit(this._lockedObj);
			}
		}

		internal object Item(string key)
		{
			// Null is returned both for a missing key and for a key stored with a null value.
			object result = null;
			Monitor.Enter(this._lockedObj);
			try
			{
				if (this._h.ContainsKey(key))
				{
					CacheEntry itemInCache = (CacheEntry)this._h[key];
					result = itemInCache.Value;
				}
			}
			finally
			{
				Monitor.Exit(this._lockedObj);
			}
			return result;
		}

		private void MemoryStatusTimerCallback(object state)
		{
			Monitor.Enter(this._lockedObj);
			try
			{
				CacheEntry itemInCache = null;
				// Keys are collected first and removed after the loop, because removing from a
				// Hashtable while enumerating its Keys throws.
				ArrayList keysToRemove = new ArrayList();

				foreach (object key in this._h.Keys)
				{
					string strKey = Conversions.ToString(key);
					itemInCache = (CacheEntry)this._h[strKey];
					// Comparison is against local time: an entry added with
					// DateTime.Now.AddSeconds(5) is dropped at the first tick after five seconds
					// have passed.
					if (itemInCache.ExpiredOn < DateTime.Now)
					{
						keysToRemove.Add(strKey);
					}
				}

				for (int i = 0; i <= keysToRemove.Count - 1; i++)
				{
					this._h.Remove(keysToRemove[i]);
				}
			}
			finally
			{
				Monitor.Exit(this._lockedObj);
			}
		}

		protected virtual void Dispose(bool disposing)
		{
			if (disposing && this._timer2UpdateCache != null)
			{
				this._timer2UpdateCache.Dispose();
				this._timer2UpdateCache = null;
			}
		}

		public void Dispose()
		{
			this.Dispose(true);
			GC.SuppressFinalize(this);
		}

		private readonly Hashtable _h;
		private Timer _timer2UpdateCache;
		private readonly object _lockedObj;
	}
}
