/*
 * Collects loc and lastmod pairs and renders them as a sitemaps.org urlset, one url element per
 * item in insertion order. Write is the rendering helper that Rss also calls.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Xml;

namespace Dalvitix.Common
{
	/// <summary>
	/// A sitemaps.org urlset.
	/// </summary>
	public class Sitemap
	{
		public class Item
		{
			public string loc, lastmod;
		}
		private readonly List<Item> FItems = new List<Item>();
		public void AddItem(Item i)
		{
			FItems.Add(i);
		}
		public string Xml
		{
			get
			{
				return Write(w =>
				{
					w.WriteStartElement("urlset", "http://www.sitemaps.org/schemas/sitemap/0.9");
					foreach (Item i in FItems)
					{
						w.WriteStartElement("url");
						w.WriteElementString("loc", i.loc);
						w.WriteElementString("lastmod", i.lastmod);
						w.WriteEndElement();
					}
					w.WriteEndElement();
				});
			}
		}
		internal static string Write(Action<XmlWriter> body)
		{
			// The UTF-8 encoding without a BOM keeps a byte order mark out of the decoded string.
			// The bytes are read only after the using block has disposed, and so flushed, the
			// writer.
			MemoryStream m = new MemoryStream();
			using (XmlWriter w = XmlWriter.Create(m, new XmlWriterSettings { Encoding = new UTF8Encoding(false) }))
			{
				w.WriteStartDocument();
				body(w);
				w.WriteEndDocument();
			}
			return Encoding.UTF8.GetString(m.ToArray());
		}
	}
}
