/*
 * Exposes one shared settings instance, wrapped by Synchronized so that access from several
 * threads is serialized.
 */
namespace Dalvitix.Common.My
{
	internal sealed partial class MySettings : System.Configuration.ApplicationSettingsBase
	{
		private static readonly MySettings defaultInstance = (MySettings)Synchronized(new MySettings());
		public static MySettings Default
		{
			get { return defaultInstance; }
		}
	}
}
