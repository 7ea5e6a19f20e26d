/*
 * Builds a throwaway copy of the example site, compiles an extra module into it, and starts it
 * with the repository's example/serve script on a port the operating system reports as free. The
 * constructor's order matters: find the repository, copy the files, compile the module, pick the
 * port, then serve. Tests then talk to the site through one HttpClient whose cookies persist,
 * mostly by posting forms to the ktml4.aspx service page. Dispose runs the serve script with stop
 * and then deletes the folder.
 */
using System;
using System.CodeDom.Compiler;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Text.RegularExpressions;
using Xunit;

namespace AlbeLio.WebControls.Tests
{
	/// <summary>
	/// The example site in a temporary folder, with the built assemblies, the includes/ tree, the
	/// test pages of site/ and a custom module, served by example/serve on a free port.
	/// </summary>
	public class SiteFixture : IDisposable
	{
		public readonly string Root;
		public const string Service = "includes/ktm/service/aspx/ktml4.aspx";
		private readonly string repo;
		private readonly string port;
		private readonly HttpClient client;
		public readonly Uri Url;
		public readonly CookieContainer Cookies = new CookieContainer();

		/// <summary>
		/// Compiled into modules/Echo.dll, it answers with "echo:" plus the trimmed text form
		/// field, so " hi " gives "echo:hi".
		/// </summary>
		private const string EchoModule = @"
namespace AlbeLio.WebControls.Modules
{
	public class KtmlEchoModule : KtmlGenericModule
	{
		public object run()
		{
			return ""echo:"" + context.Request.Form[""text""].Trim();
		}
	}
}";

		public SiteFixture()
		{
			string bin = AppDomain.CurrentDomain.BaseDirectory;
			repo = bin;
			// Climbs from the test output folder until a folder holding example/serve is found;
			// TrimEnd stops GetDirectoryName from returning the same folder for a path that ends
			// in a slash.
			while (!File.Exists(Path.Combine(repo, "example/serve")))
			{
				repo = Path.GetDirectoryName(repo.TrimEnd('/'));
			}
			// The "N" format gives 32 hex digits with no dashes, so each fixture gets its own
			// folder.
			Root = Path.Combine(Path.GetTempPath(), "albelio-site-" + Guid.NewGuid().ToString("N"));
			Directory.CreateDirectory(Root);
			foreach (string page in new string[] {"Default.aspx", "web.config"})
			{
				File.Copy(Path.Combine(repo, "example", page), Path.Combine(Root, page));
			}
			CopyFolder(Path.Combine(repo, "002_AlbeLioWebControls/includes"), Path.Combine(Root, "includes"));
			// site/ is merged into the root with overwrite, so its files replace Default.aspx or
			// web.config if they share a name.
			CopyFolder(Path.Combine(repo, "tests/AlbeLioWebControls.Tests/site"), Root);
			Directory.CreateDirectory(Path.Combine(Root, "bin"));
			Directory.CreateDirectory(Path.Combine(Root, "modules"));
			foreach (string dll in new string[] {"AlbeLio.Common.dll", "AlbeLio.WebControls.dll"})
			{
				File.Copy(Path.Combine(bin, dll), Path.Combine(Root, "bin", dll), true);
			}

			CompilerParameters options = new CompilerParameters(new string[] {"System.dll", "System.Web.dll", Path.Combine(bin, "AlbeLio.WebControls.dll")}, Path.Combine(Root, "modules/Echo.dll"));
			CompilerResults built = CodeDomProvider.CreateProvider("CSharp").CompileAssemblyFromSource(options, EchoModule);
			// A compile error fails the constructor, which fails every test in the collection.
			Assert.Empty(built.Errors);

			// Port 0 makes the system choose a free port, which is read and released so the script
			// can bind it.
			TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
			listener.Start();
			port = ((IPEndPoint) listener.LocalEndpoint).Port.ToString();
			listener.Stop();
			Assert.Equal(0, Serve(Root));

			Url = new Uri("http://127.0.0.1:" + port + "/");
			// Sharing Cookies lets session cookies carry over between calls and lets tests read
			// them.
			client = new HttpClient(new HttpClientHandler {CookieContainer = Cookies});
			client.BaseAddress = Url;
			client.Timeout = TimeSpan.FromMinutes(2);
		}

		private int Serve(string what)
		{
			Process serve = Process.Start(new ProcessStartInfo("bash", Path.Combine(repo, "example/serve") + " " + what + " " + port) {UseShellExecute = false});
			serve.WaitForExit();
			return serve.ExitCode;
		}

		private static void CopyFolder(string from, string to)
		{
			Directory.CreateDirectory(to);
			foreach (string file in Directory.GetFiles(from))
			{
				File.Copy(file, Path.Combine(to, Path.GetFileName(file)), true);
			}
			foreach (string folder in Directory.GetDirectories(from))
			{
				CopyFolder(folder, Path.Combine(to, Path.GetFileName(folder)));
			}
		}

		public HttpResponseMessage Send(HttpRequestMessage request)
		{
			return client.SendAsync(request).Result;
		}

		public string Get(string url)
		{
			return client.GetStringAsync(url).Result;
		}

		/// <summary>
		/// The session id that the page gave to the editor bound to clientId.
		/// </summary>
		public string EditorId(string html, string clientId)
		{
			// A failed match yields an empty string; for clientId k1, "var k1_id = 'abc'" gives
			// abc.
			return Regex.Match(html, "var " + clientId + "_id = '([^']*)'").Groups[1].Value;
		}

		/// <summary>
		/// Posts the fields, given as name and value pairs, to the service page.
		/// </summary>
		public string Post(string query, params string[] fields)
		{
			MultipartFormDataContent form = new MultipartFormDataContent();
			// Even indexes are names and odd ones values; an odd count throws at fields[i + 1].
			for (int i = 0; i < fields.Length; i += 2)
			{
				form.Add(new StringContent(fields[i + 1]), fields[i]);
			}
			return Answer(query, form);
		}

		/// <summary>
		/// Uploads content as the file fileName, the way the editor's file browser does.
		/// </summary>
		public string Upload(string id, string submode, string fileName, byte[] content)
		{
			MultipartFormDataContent form = new MultipartFormDataContent();
			form.Add(new ByteArrayContent(content), "Filedata", fileName);
			return Answer("?id=" + id + "&module=file&method=upload&submode=" + submode + "&folder=", form);
		}

		private string Answer(string query, HttpContent form)
		{
			// The body is returned whatever the status code.
			return client.PostAsync(Service + query, form).Result.Content.ReadAsStringAsync().Result;
		}

		public void Dispose()
		{
			Serve("stop");
			client.Dispose();
			Directory.Delete(Root, true);
		}
	}

	/// <summary>
	/// Tests marked with Collection("site") share one fixture, built once and disposed after the
	/// last of them.
	/// </summary>
	[CollectionDefinition("site")]
	public class SiteCollection : ICollectionFixture<SiteFixture>
	{
	}
}
