/*
 * Item is a mutable name/value pair. ItemConfig keeps a dictionary from name to item alongside the
 * base class's storage and updates both on Add, Remove and Clear, while Count, Contains and the
 * lookups read only the dictionary. Serialization goes through XmlSerialize.
 */
using System.Collections.Generic;

namespace Dalvitix.Common 
{
	public class Item
	{
		public string Name;
		public string Value;
		public Item()
		{
		}
		public Item(string newName, string newValue)
		{
			Name = newName;
			Value = newValue;
		}
	}
	public class ItemConfig<T> : BaseConfig<T> where T : Item
	{
		Dictionary<string, T> FItemsByName;
		public override int Count
		{
			get
			{
				return FItemsByName.Count;
			}
		}
		public override void Add(T item)
		{
			// Dictionary.Add throws on a duplicate name before base.Add runs, so neither store
			// receives the item.
			FItemsByName.Add(item.Name, item);
			base.Add(item);
		}
		public override bool Remove(T item)
		{
			FItemsByName.Remove(item.Name);
			return base.Remove(item);
		}
		public override void Clear()
		{
			FItemsByName.Clear();
			base.Clear();
		}
		public override bool Contains(T item)
		{
			return FItemsByName.ContainsKey(item.Name);
		}
		/// <summary>
		/// The setter stores value under value.Name. If that differs from key, the old entry under
		/// key is removed and the new one is filed under its own name.
		/// </summary>
		public virtual T this[string key]
		{
			get
			{
				return FItemsByName[key];
			}
			set
			{
				// The entry under the key, if any, is replaced.
				if (FItemsByName.ContainsKey(key))
					Remove(FItemsByName[key]);
				Add(value);
			}
		}
		public virtual Dictionary<string, T>.KeyCollection Keys
		{
			get
			{
				return FItemsByName.Keys;
			}
		}
		public virtual Dictionary<string, T>.ValueCollection Values
		{
			get
			{
				return FItemsByName.Values;
			}
		}
		public override string ToString()
		{
			return Serialize();
		}
		public virtual bool ContainsKey(string key)
		{
			return FItemsByName.ContainsKey(key);
		}
		public virtual bool ContainsValue(T value)
		{
			return FItemsByName.ContainsValue(value);
		}
		public ItemConfig()
		{
			FItemsByName = new Dictionary<string, T>();
		}
		public ItemConfig(params T[] items)
		{
			FItemsByName = new Dictionary<string, T>();
			foreach (T item in items)
				Add(item);
		}
		public virtual ItemConfig<T> Clone()
		{
			ItemConfig<T> r = new ItemConfig<T>();
			foreach (T item in Values)
			{
				// CreateInstance needs a public parameterless constructor on T; each copy is a new
				// object, so the clone shares no Item instances with the source.
				T copy = System.Activator.CreateInstance<T>();
				copy.Name = string.Copy(item.Name);
				copy.Value = string.Copy(item.Value);
				r.Add(copy);
			}
			return r;
		}
		public virtual ItemConfig<T> LoadFile(string fileName)
		{
			return (ItemConfig<T>)base.LoadFile(fileName);
		}
		public virtual ItemConfig<T> LoadString(string s)
		{
			return (ItemConfig<T>)DeSerialize(s);
		}
		public override object DeSerialize(string s)
		{
			XmlSerialize<ItemConfig<T>> d = new XmlSerialize<ItemConfig<T>>();
			return d.DeSerialize(s);
		}
		public override string Serialize()
		{
			XmlSerialize<ItemConfig<T>> d = new XmlSerialize<ItemConfig<T>>();
			return d.Serialize(this);
		}
	}
}
