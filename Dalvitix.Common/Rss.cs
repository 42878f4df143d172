/*
 * Holds one channel and a list of items and renders them as an RSS 2.0 document on each read of
 * Xml. The rendering goes through Sitemap.Write, which supplies the UTF-8 writer and the XML
 * declaration. AddChannel replaces the whole channel, while AddItem appends, so items appear in
 * the order they were added.
 */
using System.Collections.Generic;
using System.Xml;

namespace Dalvitix.Common
{
	/// <summary>
	/// An RSS 2.0 document: one channel and its items.
	/// </summary>
	public class Rss
	{
		public class Channel
		{
			public string title, description, generator, link, pubDate;
		}
		public class Item
		{
			public string title, link, pubDate, description, guid;
		}
		private Channel FChannel = new Channel();
		private readonly List<Item> FItems = new List<Item>();
		public void AddChannel(Channel c)
		{
			FChannel = c;
		}
		public void AddItem(Item i)
		{
			FItems.Add(i);
		}
		public string Xml
		{
			get
			{
				return Sitemap.Write(w =>
				{
					w.WriteStartElement("rss");
					w.WriteAttributeString("version", "2.0");
					w.WriteStartElement("channel");
					w.WriteElementString("title", FChannel.title);
					w.WriteElementString("link", FChannel.link);
					w.WriteElementString("description", FChannel.description);
					w.WriteElementString("generator", FChannel.generator);
					w.WriteElementString("pubDate", FChannel.pubDate);
					// Items are written inside channel, after its five fields. The two
					// WriteEndElement calls below then close channel and rss in that order.
					foreach (Item i in FItems)
					{
						w.WriteStartElement("item");
						w.WriteElementString("title", i.title);
						w.WriteElementString("link", i.link);
						w.WriteElementString("pubDate", i.pubDate);
						w.WriteElementString("description", i.description);
						w.WriteElementString("guid", i.guid);
						w.WriteEndElement();
					}
					w.WriteEndElement();
					w.WriteEndElement();
				});
			}
		}
	}
}
