/*
 * Keeps items in a private list and exposes it through ICollection, where Remove and Contains
 * match items by Name rather than by reference. Add appends without checking names, so two items
 * can share one. LoadFile reads the whole file and returns whatever the subclass's DeSerialize
 * makes of the text.
 */
using System.Collections;
using System.Collections.Generic;
using System.IO;

namespace Dalvitix.Common
{
	/// <summary>
	/// Ordered list of items behind ItemConfig; the order is the int index and the XML order.
	/// </summary>
	public abstract class BaseConfig<T> : ICollection<T> where T : Item
	{
		private readonly List<T> FItems = new List<T>();
		public virtual int Count
		{
			get { return FItems.Count; }
		}
		public bool IsReadOnly
		{
			get { return false; }
		}
		public T this[int index]
		{
			get { return FItems[index]; }
		}
		public virtual void Add(T item)
		{
			FItems.Add(item);
		}
		public virtual bool Remove(T item)
		{
			// RemoveAll drops every item with that Name, so two items named SITE_NAME both go; the
			// result is true when at least one matched.
			return FItems.RemoveAll(i => i.Name == item.Name) > 0;
		}
		public virtual void Clear()
		{
			FItems.Clear();
		}
		public virtual bool Contains(T item)
		{
			return FItems.Exists(i => i.Name == item.Name);
		}
		public void CopyTo(T[] array, int arrayIndex)
		{
			FItems.CopyTo(array, arrayIndex);
		}
		public IEnumerator<T> GetEnumerator()
		{
			return FItems.GetEnumerator();
		}
		IEnumerator IEnumerable.GetEnumerator()
		{
			return FItems.GetEnumerator();
		}
		public virtual object LoadFile(string fileName)
		{
			return DeSerialize(File.ReadAllText(fileName));
		}
		public abstract object DeSerialize(string s);
		public abstract string Serialize();
	}
}
