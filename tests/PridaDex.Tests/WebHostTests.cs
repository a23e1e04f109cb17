/*
 * Runs a throwing ASP.NET page behind a FastCGI server and a web server, both started by StandIns.
 * The page lives in a temporary site that holds the freshly built library and a web.eof options
 * file. The test checks two things: the returned page uses the HTML layout from those options with
 * the message escaped, and the message is written to web.el in the site folder.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Reflection;
using System.Threading;
using PridaDex;
using Xunit;

namespace PridaDex.Tests
{
	public class WebHostTests
	{
		/// <summary>The page's body, also for an error status.</summary>
		private static string Get(string url)
		{
			var request = WebRequest.Create(url);
			request.Timeout = 15000;
			try
			{
				using (var response = request.GetResponse())
					return new StreamReader(response.GetResponseStream()).ReadToEnd();
			}
			catch (WebException e) when (e.Response != null)
			{
				return new StreamReader(e.Response.GetResponseStream()).ReadToEnd();
			}
		}

		[Fact]
		public void ThrowingPageGetsTheErrorPageFromWebEofLayoutAndTheLogInWebEl()
		{
			string site = Path.Combine(Path.GetTempPath(), "pridadex-site-" + Guid.NewGuid().ToString("N"));
			string bin = Path.Combine(site, "bin");
			Directory.CreateDirectory(bin);
			foreach (string f in Directory.GetFiles(Path.Combine(StandIns.Root, "stubs", "aspnet-site", "app")))
				File.Copy(f, Path.Combine(site, Path.GetFileName(f)));
			// bin/ gets the freshly built library and the assemblies it needs from the build output.
			var names = new Queue<AssemblyName>(new[] { typeof(ExceptionHandler).Assembly.GetName() });
			// This walks the references breadth-first. An assembly that is missing from the build
			// output, such as a framework one, is skipped, and so is one already copied, which
			// also stops cycles.
			while (names.Count > 0)
			{
				string name = names.Dequeue().Name + ".dll";
				string from = Path.Combine(AppContext.BaseDirectory, name);
				if (!File.Exists(from) || File.Exists(Path.Combine(bin, name))) continue;
				File.Copy(from, Path.Combine(bin, name));
				foreach (AssemblyName r in Assembly.ReflectionOnlyLoadFrom(from).GetReferencedAssemblies()) names.Enqueue(r);
			}
			var options = new NorteRenOptions("");
			options.HtmlLayout = "<html><body><h1>Site error</h1><%HTML_TAG%></body></html>";
			options.SaveToFile(Path.Combine(site, "web.eof"));

			// Debian's lighttpd in front of its fastcgi-mono-server4 (xsp4 4.2 does not start under
			// Mono 6.8). The server keeps the test's X display: the report reads the screen. The
			// library's paths must not rely on Mono's backslash mapping.
			var standIns = new StandIns();
			try
			{
				int webPort = StandIns.FreePort(), fcgiPort = StandIns.FreePort();
				// The null value removes MONO_IOMAP from the children's environment. The ports and
				// the site folder are passed on for the server configuration.
				var environment = new Dictionary<string, string> { ["MONO_IOMAP"] = null, ["WEB_PORT"] = webPort.ToString(), ["FCGI_PORT"] = fcgiPort.ToString(), ["WEB_ROOT"] = site };
				standIns.Start("fastcgi-mono-server4", "--applications=/:" + site + " --socket=tcp:127.0.0.1:{0}", fcgiPort, environment);
				standIns.Start("/usr/sbin/lighttpd", "-D -f " + Path.Combine(StandIns.Root, "stubs", "aspnet-site", "lighttpd.conf"), webPort, environment);
				string page = Get("http://127.0.0.1:" + webPort + "/Throw.aspx?msg=" + Uri.EscapeDataString("Order 42 & \"rush\""));

				Assert.Contains("<h1>Site error</h1>", page);
				// The message reaches the page HTML-encoded, with the ampersand and quotes
				// included.
				Assert.Contains("Order 42 &amp; &quot;rush&quot;", page);
				string log = Path.Combine(site, "web.el");
				// The log may appear after the response, so it is polled every 100 ms for up to 5
				// s.
				for (var clock = Stopwatch.StartNew(); !File.Exists(log) && clock.ElapsedMilliseconds < 5000; Thread.Sleep(100)) { }
				Assert.Contains("Order 42 & \"rush\"", File.ReadAllText(log));
			}
			finally
			{
				standIns.Dispose();
				Directory.Delete(site, true);
			}
		}
	}
}
