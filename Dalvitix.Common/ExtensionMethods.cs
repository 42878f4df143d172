/*
 * Adds XmlEncode to strings by passing the text to Functions.Current.XmlEncode.
 */
namespace Dalvitix.Common.ExtensionMethods
{
	public static class StringExtensionMethods
	{
		public static string XmlEncode(this string s)
		{
			return Functions.Current.XmlEncode(s);
		}
	}
}
