/*
 * Calls the service endpoint the way the editor's script does, using the standalone editor's id
 * that the constructor reads from Default.aspx. Call turns a "name=value&..." string into the
 * alternating name and value list that site.Post takes, with an optional query string. Picture
 * writes blank bitmaps into the upload folders, and SizeOf reads their dimensions back. The tests
 * cover security refusals, the folder, file and image modules, the metadata cache behind image
 * info, custom modules and the forms an answer can take.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Text;
using Xunit;

namespace AlbeLio.WebControls.Tests
{
	/// <summary>
	/// KtmlServiceProvider behind the service page, called the way the editor's script calls it.
	/// </summary>
	[Collection("site")]
	public class ServiceTests
	{
		private readonly SiteFixture site;
		private readonly string id;

		public ServiceTests(SiteFixture site)
		{
			this.site = site;
			id = site.EditorId(site.Get("Default.aspx"), "standalone");
		}

		private string Call(string fields)
		{
			return Call("", fields);
		}

		private string Call(string query, string fields)
		{
			// Splitting on both '&' and '=' flattens "a=1&b=2" into a, 1, b, 2, prefixed by id and
			// its value. A field value therefore cannot contain either character.
			return site.Post(query, ("id=" + id + "&" + fields).Split('&', '='));
		}

		private string Upload(string folder)
		{
			// Upload areas sit under the site root in uploads/<folder>, for example media or
			// files.
			return Path.Combine(site.Root, "uploads", folder);
		}

		private static void Picture(string path, int width, int height, ImageFormat format)
		{
			Directory.CreateDirectory(Path.GetDirectoryName(path));
			// The bitmap is disposed after saving so its GDI resources are released before the
			// service reads the file.
			using (Bitmap bitmap = new Bitmap(width, height))
			{
				bitmap.Save(path, format);
			}
		}

		private static Size SizeOf(string path)
		{
			// Image.FromFile keeps the file locked until disposal, so the size is copied out
			// inside the using block.
			using (Image image = Image.FromFile(path))
			{
				return image.Size;
			}
		}

		/// <summary>
		/// Each row gives the form fields, the expected code and, for failed security checks, the
		/// field named in the message. Refusals cover an unregistered module, a disallowed method,
		/// an empty or unknown submode, climbing out, nested create, the thumbnail folder, a banned
		/// extension, nested file paths and a non-image file.
		/// </summary>
		[Theory]
		[InlineData("module=templates&method=read", "KTML_SECURITY_MODULE_NOTREG")]
		[InlineData("module=folder&method=rename", "KTML_SECURITY_METHOD_NOTSUP")]
		[InlineData("module=folder&method=read&submode=", "KTML_SECURITY_FAILED", "submode")]
		[InlineData("module=folder&method=read&submode=other", "KTML_SECURITY_FAILED", "submode")]
		[InlineData("module=folder&method=read&submode=media&folder=../..", "KTML_SECURITY_FAILED", "folder")]
		[InlineData("module=folder&method=create&submode=media&folder=a/b", "KTML_SECURITY_FAILED", "folder")]
		[InlineData("module=folder&method=read&submode=media&folder=.thumbnails", "KTML_SECURITY_FAILED", "folder")]
		[InlineData("module=file&method=delete&submode=file&filename=x.exe", "KTML_SECURITY_FAILED", "filename")]
		[InlineData("module=file&method=delete&submode=file&filename=a/b/x.txt", "KTML_SECURITY_FAILED", "filename")]
		[InlineData("module=image&method=getfileinfo&folder=&rel_filename=x.txt", "KTML_SECURITY_FAILED", "rel_filename")]
		public void SecurityRefusesWithItsCode(string fields, string code, string field = null)
		{
			string answer = Call(fields);

			Assert.Contains("'code': '" + code + "'", answer);
			if (field != null)
			{
				Assert.Contains("Security check failed on " + field + ".", answer);
			}
		}

		[Fact]
		public void UnknownSessionIdIsRefused()
		{
			// "0123" was never issued, so no session entry matches it.
			string answer = site.Post("", "id", "0123", "module", "folder", "method", "read", "submode", "media", "folder", "");

			Assert.Contains("'code': 'NET_KTML_INVALID_SESSION'", answer);
		}

		[Fact]
		public void FolderModuleReadsCreatesAndDeletes()
		{
			Directory.CreateDirectory(Upload("files"));
			File.WriteAllText(Path.Combine(Upload("files"), "readme.txt"), "hello");
			Assert.Equal("'docs/'", Call("module=folder&method=create&submode=media&folder=docs"));
			Picture(Path.Combine(Upload("media"), "docs/pic.png"), 30, 20, ImageFormat.Png);
			// The preview is made before the listing so the image entry can report its thumbnail
			// path.
			Call("module=image&method=createpreview&folder=docs&rel_filename=pic.png&size=small");

			string folders = Call("module=folder&method=read&submode=media&folder=&what=folders&filter=images&encoding=utf-8");
			string images = Call("module=folder&method=read&submode=media&folder=docs&what=files&filter=images&encoding=utf-8");
			string documents = Call("module=folder&method=read&submode=file&folder=&what=files&filter=documents&encoding=utf-8");

			Assert.Contains("'name': 'docs'", folders);
			// docs now holds a .thumbnails folder from the preview, yet subfolders is '0', so the
			// thumbnail folder is not counted. One file exists and it passes the image filter.
			Assert.Contains("'subfolders': '0'", folders);
			Assert.Contains("'allfiles': '1'", folders);
			Assert.Contains("'filteredfiles': '1'", folders);
			Assert.Contains("'name': 'pic.png'", images);
			// The thumbnail name carries the configured 100 by 100 size, so pic.png becomes
			// pic_100x100.png under docs/.thumbnails.
			Assert.Contains("'thumbnail': 'docs/.thumbnails/pic_100x100.png'", images);
			Assert.Contains("'width': '30'", images);
			Assert.Contains("'height': '20'", images);
			Assert.Contains("'name': 'readme.txt'", documents);
			Assert.Contains("'size': '5'", documents);
			Assert.Equal("'docs/'", Call("module=folder&method=delete&submode=media&folder=docs"));
			Assert.False(Directory.Exists(Path.Combine(Upload("media"), "docs")));
			// Deleting the root of the file area is refused as an invalid argument, and its files
			// stay in place.
			Assert.Contains("'code': 'KTML_ARGUMENT_INVALID'", Call("module=folder&method=delete&submode=file&folder="));
			Assert.True(File.Exists(Path.Combine(Upload("files"), "readme.txt")));
		}

		[Fact]
		public void FileModuleUploadsWithItsChecksAndDeletes()
		{
			byte[] text = Encoding.ASCII.GetBytes("text");

			// Special characters in the name are replaced, so "my file#1.txt" becomes "my
			// file_1.txt". A clash with an existing file appends _1 instead of overwriting it.
			Assert.Equal("'my file_1.txt'", site.Upload(id, "file", "my file#1.txt", text));
			Assert.Equal("'my file_1_1.txt'", site.Upload(id, "file", "my file#1.txt", text));
			// 1100 KB exceeds the 1024 KB limit, and the rejected upload leaves no file behind.
			Assert.Contains("The file is larger than 1024 KB.", site.Upload(id, "file", "big.txt", new byte[1100 * 1024]));
			Assert.False(File.Exists(Path.Combine(Upload("files"), "big.txt")));
			Assert.Equal("'my file_1_1.txt'", Call("module=file&method=delete&submode=file&filename=my file_1_1.txt"));
			Assert.False(File.Exists(Path.Combine(Upload("files"), "my file_1_1.txt")));
			Assert.True(File.Exists(Path.Combine(Upload("files"), "my file_1.txt")));
		}

		[Fact]
		public void DeletingAFileRemovesOnlyItsOwnThumbnails()
		{
			Picture(Path.Combine(Upload("media"), "a.jpg"), 300, 200, ImageFormat.Jpeg);
			Picture(Path.Combine(Upload("media"), "data.jpg"), 300, 200, ImageFormat.Jpeg);
			// Both previews are made in one request by joining the names with '|'. data.jpg is
			// used because its thumbnail name data_100x100.jpg ends with a_100x100.jpg, so
			// deletion must match the whole name.
			Call("module=image&method=createpreview&folder=&rel_filename=a.jpg|data.jpg&size=small");
			Assert.True(File.Exists(Path.Combine(Upload("media"), ".thumbnails/a_100x100.jpg")));

			Assert.Equal("'a.jpg'", Call("module=file&method=delete&submode=media&filename=a.jpg"));

			Assert.False(File.Exists(Path.Combine(Upload("media"), ".thumbnails/a_100x100.jpg")));
			Assert.True(File.Exists(Path.Combine(Upload("media"), ".thumbnails/data_100x100.jpg")));
		}

		/// <summary>
		/// The rows run the preview through the default configuration for two formats, and through
		/// the magick editor's own configuration and upload folder on extra.aspx.
		/// </summary>
		[Theory]
		[InlineData("Default.aspx", "standalone", "media", "png")]
		[InlineData("Default.aspx", "standalone", "media", "gif")]
		[InlineData("extra.aspx", "magick", "magick", "png")]
		public void ImageModuleMakesPreviewsAndReadsInfo(string page, string editor, string folder, string extension)
		{
			string editorId = site.EditorId(site.Get(page), editor);
			string image = Path.Combine(Upload(folder), "q." + extension);
			string thumbnail = Path.Combine(Upload(folder), ".thumbnails/q_100x100." + extension);
			Picture(image, 300, 200, extension == "gif" ? ImageFormat.Gif : ImageFormat.Png);
			string[] preview = {"id", editorId, "module", "image", "method", "createpreview", "folder", "", "rel_filename", "q." + extension, "size", "small"};

			string answer = site.Post("", preview);
			// The thumbnail's write time is taken after the first preview so the second call can
			// be shown to reuse it rather than rebuild it.
			DateTime made = File.GetLastWriteTimeUtc(thumbnail);
			string again = site.Post("", preview);
			string info = site.Post("", "id", editorId, "module", "image", "method", "getfileinfo", "folder", "", "rel_filename", "q." + extension);

			Assert.Contains("'thumbnail': '.thumbnails/q_100x100." + extension + "'", answer);
			Assert.Contains("'width': '300'", answer);
			// A 300 by 200 image fitted into 100 by 100 keeps its aspect: the width is 100 and the
			// height is 200*100/300 = 66.7, which becomes 67.
			Assert.Equal(new Size(100, 67), SizeOf(thumbnail));
			Assert.Contains("'thumbnail': '.thumbnails/q_100x100." + extension + "'", again);
			Assert.Equal(made, File.GetLastWriteTimeUtc(thumbnail));
			Assert.Contains("'width': '300'", info);
			Assert.Contains("'height': '200'", info);
			Assert.Contains("'size': '" + new FileInfo(image).Length + "'", info);
		}

		[Fact]
		public void ImageInfoComesFromTheCacheWhileTheImageIsUnchanged()
		{
			string image = Path.Combine(Upload("media"), "cached.png");
			string meta = Path.Combine(Upload("media"), ".thumbnails/cached.png.meta");
			string[] info = {"id", id, "module", "image", "method", "getfileinfo", "folder", "", "rel_filename", "cached.png"};
			Picture(image, 40, 30, ImageFormat.Png);
			Directory.CreateDirectory(Path.GetDirectoryName(meta));
			// The first call measures the image and writes the .meta file as width x height x
			// date. Its date part is kept to forge a cache entry.
			site.Post("", info);
			string date = File.ReadAllText(meta).Split('x')[2];

			// A forged width of 7 with the true date is served as stored, which shows the image is
			// not measured again while the date matches.
			File.WriteAllText(meta, "7x9x" + date);
			string cached = site.Post("", info);
			// Moving the write time back an hour makes the stored date stale, so the image is
			// measured again at 40 by 30.
			File.SetLastWriteTime(image, DateTime.Now.AddHours(-1));
			string measured = site.Post("", info);
			// A non-numeric width fails to parse before the date is read. The date therefore stays
			// at the current time, mismatches, and the cache is rebuilt from a fresh measurement.
			File.WriteAllText(meta, "ax9x" + File.ReadAllText(meta).Split('x')[2]);
			string damagedSize = site.Post("", info);
			// The damaged date is checked through the folder listing. It also reports width 40, so
			// its size lookup rejects a cache whose date does not parse.
			File.WriteAllText(meta, "7x9xdamaged");
			string damagedDate = Call("module=folder&method=read&submode=media&folder=&what=files&filter=images&encoding=utf-8");

			Assert.Contains("'width': '7'", cached);
			Assert.Contains("'width': '40'", measured);
			Assert.Contains("'height': '30'", measured);
			Assert.Contains("'width': '40'", damagedSize);
			Assert.Contains("'width': '40'", damagedDate);
		}

		[Fact]
		public void ModuleExceptionAnswersAsOneScriptString()
		{
			string custom = site.EditorId(site.Get("extra.aspx"), "custom");

			// With no text field, the echo module ends in a NullReferenceException. The exception
			// text is escaped so its newlines become \n and the answer stays on one line.
			string answer = site.Post("", "id", custom, "module", "echo", "method", "run");

			Assert.StartsWith("{'error': {", answer);
			Assert.Contains("NullReferenceException", answer);
			Assert.DoesNotContain("\n", answer);
			Assert.Contains("\\n", answer);
		}

		[Fact]
		public void CustomModuleIsLoadedAndRun()
		{
			string custom = site.EditorId(site.Get("extra.aspx"), "custom");

			Assert.Equal("'echo:hi'", site.Post("", "id", custom, "module", "echo", "method", "run", "text", "hi"));
			// RawRequest wraps the answer in a textarea and HTML-encodes it, so the posted
			// "a&amp;b" appears encoded once more.
			Assert.Contains("<textarea>echo:a&amp;amp;b</textarea>", site.Post("", "id", custom, "module", "echo", "method", "run", "text", "a&amp;b", "RawRequest", "1"));
		}

		[Fact]
		public void AnswerFormsFollowTheRequest()
		{
			// The same folder is created twice. The first raw answer is plain, and the second
			// fails and is wrapped in a textarea with the id "error".
			string raw = Call("module=folder&method=create&submode=media&folder=raw&RawRequest=1");
			string rawError = Call("module=folder&method=create&submode=media&folder=raw&RawRequest=1");
			string before = site.Get("status.aspx?id=" + id);
			// savetosession in the query string makes the service keep the answer in the session.
			// status.aspx reports a number that must grow by exactly one.
			Call("?savetosession=true", "module=folder&method=create&submode=media&folder=saved");
			string after = site.Get("status.aspx?id=" + id);
			// An upload call with no posted file gets an empty answer.
			string noFile = Call("?module=file&method=upload&submode=file&folder=", "x=1");

			Assert.Contains("<textarea>raw/</textarea>", raw);
			Assert.Contains("<textarea id=\"error\">{'error': {", rawError);
			Assert.Equal(int.Parse(before) + 1, int.Parse(after));
			Assert.Equal("", noFile);
		}

		[Fact]
		public void ErrorCodesResolveToMessagesWithTheirArguments()
		{
			string type = site.Upload(id, "file", "bad.exe", new byte[] {1});
			string method = Call("module=folder&method=rename");

			// Error codes are resolved to messages with their arguments filled in: the file name
			// and extension for uploads, and the method, module and editor id for refused methods.
			Assert.Contains("'message': 'The file bad.exe could not be uploaded: The file type exe is not allowed.'", type);
			Assert.Contains("'message': 'The method rename of the module folder is not allowed for the editor " + id + ".'", method);
		}
	}
}
