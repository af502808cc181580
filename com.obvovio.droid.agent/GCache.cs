using System;
using System.Collections.Concurrent;

namespace com.obvovio.droid.agent
{
	/// <summary>
	/// In-memory cache of objects by key, each kept with the time it was stored, so callers can
	/// tell how fresh an entry is.
	/// </summary>
	public class GCache
	{
		private class Item
		{
			public object Obj;
			public DateTime Data;
		}

		private ConcurrentDictionary<string, Item> itens = new ConcurrentDictionary<string, Item>();

		public void Add(string key, object obj)
		{
			itens[key] = new Item { Obj = obj, Data = DateTime.Now };
		}

		public void Clear(string key)
		{
			itens.TryRemove(key, out _);
		}

		/// <summary>
		/// True when the key is stored and is no older than the given minutes.
		/// </summary>
		public bool Existe(string key, int minutos)
		{
			Item it;
			if (!itens.TryGetValue(key, out it)) return false;
			return DateTime.Now.Subtract(it.Data).TotalMinutes <= minutos;
		}

		/// <summary>
		/// Returns the stored object, or the type's default when the key is missing; data gets the
		/// time the entry was stored and is left as it is when there is none.
		/// </summary>
		public T Load<T>(string key, ref DateTime data)
		{
			Item it;
			if (!itens.TryGetValue(key, out it)) return default(T);
			data = it.Data;
			return (T)it.Obj;
		}
	}
}
