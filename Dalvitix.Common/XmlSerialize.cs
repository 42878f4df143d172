/*
 * Converts T to XML text and back with one XmlSerializer per instance. DeSerialize returns object,
 * so callers must cast the result.
 */
using System.IO;
using System.Xml.Serialization;

namespace Dalvitix.Common
{
	public class XmlSerialize<T>
	{
		private readonly XmlSerializer FSerializer = new XmlSerializer(typeof(T));
		public string Serialize(T obj)
		{
			using (StringWriter w = new StringWriter())
			{
				FSerializer.Serialize(w, obj);
				return w.ToString();
			}
		}
		public object DeSerialize(string s)
		{
			using (StringReader r = new StringReader(s))
			{
				return FSerializer.Deserialize(r);
			}
		}
	}
}
