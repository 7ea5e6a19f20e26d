/*
 * Loads the example site's pages over HTTP through the shared "site" fixture and checks the editor
 * markup and script each page writes. Most tests pull an editor id out of the page with EditorId,
 * then prove it against the service with FolderRead. The fixture keeps the session cookie, and the
 * service looks ids up in that session. As a result, an id only works after the page that issued
 * it has been fetched in the same session.
 */
using System;
using System.Linq;
using System.Net.Http;
using Xunit;

namespace AlbeLio.WebControls.Tests
{
	/// <summary>
	/// The KtmlLite control as the example site and the test pages render it.
	/// </summary>
	[Collection("site")]
	public class EditorTests
	{
		private readonly SiteFixture site;

		public EditorTests(SiteFixture site)
		{
			this.site = site;
		}

		/// <summary>
		/// Fields go as name, value pairs. An empty folder means the media root, and a successful
		/// listing comes back as an array starting with '['.
		/// </summary>
		private string FolderRead(string id)
		{
			return site.Post("", "id", id, "module", "folder", "method", "read", "submode", "media", "folder", "", "what", "folders", "filter", "images", "encoding", "utf-8");
		}

		[Fact]
		public void StandaloneEditorRendersTextareaScriptsAndSession()
		{
			HttpResponseMessage response = site.Send(new HttpRequestMessage(HttpMethod.Get, "Default.aspx"));
			string html = response.Content.ReadAsStringAsync().Result;

			Assert.Equal(200, (int) response.StatusCode);
			// The session cookie has to be set here, because the editor id written into the page
			// is resolved from that session by later service calls.
			Assert.NotNull(site.Cookies.GetCookies(site.Url)["ASP.NET_SessionId"]);
			Assert.Contains("<textarea cols=\"20\" rows=\"2\" name=\"standalone\" id=\"standalone\"", html);
			// Both editors share each script include, which the page holds once.
			Assert.Single(html.Split(new string[] {"/includes/ktm/core/ktml.js"}, StringSplitOptions.None).Skip(1));
			Assert.Contains("document.write('<link href=\"/includes/ktm/core/styles/ktml.css\"", html);
			Assert.Contains("ktml_init_object = { ", html);
			Assert.Contains("var $KTML4_GLOBALS = {};", html);
			Assert.Contains("KtmlVersion!=\"4.1.0\"", html);
			Assert.Contains("standalone_config = { ", html);
			Assert.Contains("standalone_config['module_props']['media']['AllowedFileTypes'] = 'bmp,jpg,jpeg,gif,png';", html);
			Assert.Contains("ktml_standalone = new ktml('standalone');", html);
			string id = site.EditorId(html, "standalone");
			// The editor id is 32 lowercase hexadecimal digits.
			Assert.Matches("^[0-9a-f]{32}$", id);
			Assert.StartsWith("[", FolderRead(id));
		}

		[Fact]
		public void BoundEditorUsesTheTextBoxAndWritesNoTextarea()
		{
			string html = site.Get("Default.aspx");

			// The bound editor takes over the "content" TextBox's textarea. No element gets the id
			// "bound", and the config and ktml object are named after "content".
			Assert.DoesNotContain("id=\"bound\"", html);
			Assert.Contains("<textarea cols=\"20\" rows=\"2\" name=\"content\" id=\"content\">", html);
			Assert.Contains("content_config = { ", html);
			Assert.Contains("ktml_content = new ktml('content');", html);
			Assert.StartsWith("[", FolderRead(site.EditorId(html, "content")));
		}

		[Fact]
		public void ToolbarPresetsGiveTheirButtons()
		{
			string all = site.Get("Default.aspx");
			string html = site.Get("extra.aspx");

			// Default.aspx's insert toolbar includes insert_image and insert_file, and
			// extra.aspx's preset omits both.
			Assert.Contains("[ '2',  'insert',  [ 'insert_link',  'insert_anchor',  'insert_table',  'insert_image',  'insert_file',  'horizontal_rule',  'insert_character' ] ]", all);
			Assert.Contains("[ '2',  'insert',  [ 'insert_link',  'insert_anchor',  'insert_table',  'horizontal_rule',  'insert_character' ] ]", html);
			Assert.Contains("minimal_config = { ", html);
			Assert.Contains("'buttons': [ [ '1',  'standard',  [ 'cut',  'copy',  'paste',  'undo',  'redo',  'find_replace',  'help' ] ],  [ '1',  'formatting',  [ 'bold',  'italic',  'underline',  'align_left',  'align_center',  'align_right',  'align_justify' ] ] ]", html);
			Assert.Contains("[ '1',  'formatting',  [ 'bold',  'italic',  'underline',  'align_left',  'align_center',  'align_right',  'align_justify',  'subscript',  'superscript' ] ],  [ '2',  'styles',", html);
			// A custom toolbar keeps its buttons in the given order and passes "--" through as
			// written.
			Assert.Contains("'buttons': [ [ '2',  'mine',  [ 'bold',  'insert_table',  '--' ] ] ]", html);
		}

		[Fact]
		public void ConfigGlobalsAndCustomModulesReachThePageAndTheRights()
		{
			string html = site.Get("extra.aspx");

			Assert.Contains("$KTML4_GLOBALS['allowed_tags_list'] = 'b,i,p,strong,em';", html);
			// The global is escaped for a single-quoted script string: the newline becomes \n and
			// the inner quotes get backslashes.
			Assert.Contains("$KTML4_GLOBALS['note'] = 'first line\\nsecond \\'line\\'';", html);
			Assert.Contains("custom_config['module_props']['echo']['AllowedModule'] = 'true';", html);
			string answer = site.Post("", "id", site.EditorId(html, "custom"), "module", "echo", "method", "other");
			// The echo module is allowed for this editor, but "other" is not one of its permitted
			// methods, so the call is refused as unsupported.
			Assert.Contains("'code': 'KTML_SECURITY_METHOD_NOTSUP'", answer);
		}

		[Fact]
		public void TestingModesWriteOnlyTheIdAndMoveTheSessionEntry()
		{
			string html = site.Get("testing.aspx");

			// In testing mode the page writes only the id, with no config, init object or ktml
			// constructor.
			string id = site.EditorId(html, "service");
			Assert.NotEqual("", id);
			Assert.DoesNotContain("service_config", html);
			Assert.DoesNotContain("ktml_init_object", html);
			Assert.DoesNotContain("new ktml(", html);
			// The written id is not a valid session key in testing mode. The session entry lives
			// under the fixed key ktml4_testing_service instead.
			Assert.Contains("'code': 'NET_KTML_INVALID_SESSION'", FolderRead(id));
			Assert.StartsWith("[", FolderRead("ktml4_testing_service"));
		}
	}
}
