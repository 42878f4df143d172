using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;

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
		Dictionary<string, T> Value;
		public override int Count
		{
			get
			{
				return Value.Count;
			}
		}
		public override void Add(T item)
		{
			Value.Add(item.Name, item);
			base.Add(item);
		}
		public override bool Remove(T item)
		{
			Value.Remove(item.Name);
			return base.Remove(item);
		}
		public override void Clear()
		{
			Value.Clear();
			base.Clear();
		}
		public override bool Contains(T item)
		{
			return Value.ContainsKey(item.Name);
		}
		public virtual T this[string key]
		{
			get
			{
				return Value[key];
			}
			set
			{
				// The entry under the key, if any, is replaced.
				if (Value.ContainsKey(key))
					Remove(Value[key]);
				Add(value);
			}
		}
		public virtual Dictionary<string, T>.KeyCollection Keys
		{
			get
			{
				return Value.Keys;
			}
		}
		public virtual Dictionary<string, T>.ValueCollection Values
		{
			get
			{
				return Value.Values;
			}
		}
		public override string ToString()
		{
			return Serialize();
		}
		public virtual bool ContainsKey(string key)
		{
			return Value.ContainsKey(key);
		}
		public virtual bool ContainsValue(T value)
		{
			return Value.ContainsValue(value);
		}
		public ItemConfig()
		{
			Value = new Dictionary<string, T>();
		}
		public ItemConfig(params T[] Param)
		{
			Value = new Dictionary<string, T>();
			foreach (T item in Param)
				Add(item);
		}
		public virtual ItemConfig<T> Clone()
		{
			ItemConfig<T> r = new ItemConfig<T>();
			foreach (T item in Values)
			{
				T copy = System.Activator.CreateInstance<T>();
				copy.Name = string.Copy(item.Name);
				copy.Value = string.Copy(item.Value);
				r.Add(copy);
			}
			return r;
		}
		public virtual ItemConfig<T> LoadFile(string newFileName)
		{
			return (ItemConfig<T>)base.LoadFile(newFileName);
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
