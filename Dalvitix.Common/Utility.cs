using System;
using System.Diagnostics;
using System.Net;
using System.Web;
using System.Web.Hosting;

namespace Dalvitix.Common
{
	/// <summary>
	/// Web helpers over the current ASP.NET request: trace, cache, paths and HTTP fetches.
	/// </summary>
	public class Utility
	{
		public static Utility Current = new Utility();

		/// <summary>
		/// Times a request from construction on; RunTime is the elapsed milliseconds as a String.
		/// </summary>
		public class StopWatchs
		{
			private readonly Stopwatch FWatch = Stopwatch.StartNew();
			public string RunTime
			{
				get { return FWatch.ElapsedMilliseconds.ToString(); }
			}
		}

		public virtual TraceContext Trace
		{
			get { return HttpContext.Current.Trace; }
		}
		public virtual object LoadCache(string key)
		{
			return HttpRuntime.Cache.Get(key);
		}
		public virtual void SaveCache(string key, object value)
		{
			if (value == null)
				HttpRuntime.Cache.Remove(key);
			else
				HttpRuntime.Cache.Insert(key, value);
		}
		public virtual string MapPath(string virtualPath)
		{
			virtualPath = virtualPath.Replace('\\', '/');
			if (HttpContext.Current != null)
				return HttpContext.Current.Server.MapPath(virtualPath);
			return HostingEnvironment.MapPath(virtualPath);
		}
		public virtual string RequestFile(string url)
		{
			using (WebClient client = new WebClient())
			{
				client.Encoding = System.Text.Encoding.UTF8;
				return client.DownloadString(url);
			}
		}
	}
}
