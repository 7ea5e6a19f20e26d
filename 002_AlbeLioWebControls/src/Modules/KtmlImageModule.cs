/*
 * Serves image requests for the editor: it makes thumbnails for a list of files, and it reports an
 * image's width, height and byte size, caching the dimensions in a small text file beside the
 * thumbnails. SetContext must run before either request method, because it fills the upload folder
 * and config file path that every path and config lookup uses. One image-processing object is
 * created lazily and reused for all files the module handles. A factory builds modules by name,
 * first from this assembly and otherwise from an assembly listed in the config file.
 */
using System;
using AlbeLio.Common.Lib;

namespace AlbeLio.WebControls.Modules
{
	/// <summary>
	/// Image module; its public lower-case methods read their arguments from the posted form and
	/// return either an error object or the result data.
	/// </summary>
	internal class KtmlImageModule: KtmlGenericModule 
	{
		/// <summary>
		/// Built on first use by CreateKtImageInstance and kept for later files and calls.
		/// </summary>
		AlbeLio.Common.Lib.KtImage image = null;
		string configFile = "";
		string folderName;

		/// <summary>
		/// Reads ktml4_props, then its properties table, then its media table from the request
		/// items. A missing level makes the next lookup fail on null, so the setup must have stored
		/// all three before this runs.
		/// </summary>
		public override void SetContext(System.Web.HttpContext context)
		{
			System.Collections.Hashtable ktml4_props = (System.Collections.Hashtable) context.Items["ktml4_props"];
			System.Collections.Hashtable properties = (System.Collections.Hashtable) ktml4_props["properties"];
			System.Collections.Hashtable media = (System.Collections.Hashtable) properties["media"];
			configFile = (string) ktml4_props["configfile"];
			folderName = (string) media["UploadFolder"];
			KtmlFunctions.CheckFolder(folderName);
			base.SetContext(context);
		}

		public KtmlImageModule ()
		{
			ModuleID = "IMAGE";
		}

		/// <summary>
		/// Builds the image object only once. The library name comes from config and defaults to
		/// ".net". For "imagemagick", a non-empty session path wins over the config path.
		/// </summary>
		private void CreateKtImageInstance () {
			if (image == null) {
				image = new AlbeLio.Common.Lib.KtImage();
				string preferedLib = KtmlFunctions.GetConfigValue(context, configFile, "KT_prefered_image_lib", ".net");
				image.SetPreferredLib(preferedLib);
				if (preferedLib == "imagemagick") {
					string execPath = "";
					if (context.Session["ktml4_filebrowser_ExecPath"] != null && (string)context.Session["ktml4_filebrowser_ExecPath"] != "") {
						execPath = (string)context.Session["ktml4_filebrowser_ExecPath"];
					} else {
						execPath = KtmlFunctions.GetConfigValue(context, configFile, "KT_prefered_imagemagick_path", "");
					}
					image.AddCommand(execPath);
				}
			}
		}

		/// <summary>
		/// Returns an ArrayList with one table per requested file. Bad arguments abort the whole
		/// call and return the stored error instead.
		/// </summary>
		public object createpreview () {

			KtmlError err;

			//check if the required arguments are specified and are valid
			if (!IsArgumentSet (context.Request.Form["rel_filename"], "rel_filename")) {
				return GetError();
			}

			string names = context.Request.Form["rel_filename"];

			// Several files come joined by '|', e.g. "a.jpg|b.png" gives two entries. Each name is
			// rewritten by ReplaceSpecialChars before validation, and one invalid name rejects the
			// whole request.
			string[] filelist = names.Split ('|');
			for (int i = 0; i<filelist.Length; i++) {
				filelist[i] = AlbeLio.Common.KtFunctions.ReplaceSpecialChars(filelist[i], "file");
				if (!IsArgumentValidFileName (filelist[i], "rel_filename")) {
					return GetError();
				}
			}

			if (!IsArgumentSet (context.Request.Form["folder"], "folder")) {
				return GetError();
			}
			if (!IsArgumentValidFolderName (context.Request.Form["folder"], "folder")) {
				return GetError();
			}
			string folder = AlbeLio.Common.KtFunctions.AddSuffixToPath(context.Request.Form["folder"]);
			// The posted folder is relative to the upload folder read in SetContext.
			folder = AlbeLio.Common.KtFunctions.NormalizeAbsolutePath(folderName + folder);

			if (!IsArgumentSet (context.Request.Form["size"], "size")) {
				return GetError();
			}
			// client thumbnail size constraints
			string thumbnailSize = context.Request.Form["size"].ToLower();

			// Only "small" is accepted. The value was lower-cased above, so "SMALL" also passes.
			if (thumbnailSize != "small") {
				
				err = new KtmlError("KTML_ARGUMENT_INVALID", new string[]{"IMAGE", "size"});
				SetError(err);
				return err;
			}

			// get thumbnail size from config file
			int thumbnailWidth = 0;
			int thumbnailHeight = 0;

			thumbnailWidth = KtmlConfig.KTML4_THUMBNAIL_WIDTH;
			thumbnailHeight = KtmlConfig.KTML4_THUMBNAIL_HEIGHT;
			// Convert.ToInt32 throws on the empty default, so a missing or non-numeric config
			// value keeps the KtmlConfig constant.
			try {
				thumbnailWidth = Convert.ToInt32(KtmlFunctions.GetConfigValue(context, configFile, "KTML4_THUMBNAIL_WIDTH", ""));
			} catch (Exception) {
			}
			try {
				thumbnailHeight = Convert.ToInt32(KtmlFunctions.GetConfigValue(context, configFile, "KTML4_THUMBNAIL_HEIGHT", ""));
			} catch (Exception) {
			}

			string thumbnailFolder = AlbeLio.Common.KtFunctions.AddSuffixToPath(KtmlFunctions.GetConfigValue(context, configFile, "KTML4_THUMBNAIL_FOLDER", KtmlConfig.KTML4_THUMBNAIL_FOLDER), "/");


			System.Collections.ArrayList retValues = new System.Collections.ArrayList();
			for (int i = 0; i < filelist.Length; i++) {
				string filename = filelist[i];
				// The thumbnail name keeps only the file part and inserts the size, e.g.
				// "pics/cat.jpg" at 100 by 80 gives "cat_100x80.jpg".
				string thumbnailName = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetFileName(filename)) + 
					"_" + thumbnailWidth + "x" + thumbnailHeight + 
					System.IO.Path.GetExtension(System.IO.Path.GetFileName(filename));

				// A missing source file adds an "ERROR" entry for that file, and the loop goes on
				// with the rest.
				if (System.IO.File.Exists(folder + filename) == false) {
					//invalid image 
					System.Collections.Hashtable retVal;
					retVal = new System.Collections.Hashtable();
					retVal.Add("thumbnail", "ERROR");

					System.Collections.Hashtable error = new System.Collections.Hashtable();
					error.Add("code", "KTML_IMAGE_ERROR");
					error.Add("message",
						AlbeLio.Common.Lib.KtResources.GetResource("KTML_ARGUMENT_INVALID", "KTML4",
						new string[]{
										"Image",
										AlbeLio.Common.KtFunctions.AddSuffixToPath(context.Request.Form["folder"], "/") + filename})
					);
					retVal.Add("error", error);
					retVal.Add("orig_filename", filename);

					retValues.Add(retVal);
				} else {
					// here we must check if there is a preview generated allready
					System.Collections.Hashtable infoMetaData;
					// An existing thumbnail is reused unless the metadata read returns "-1" as its
					// date. In that case the thumbnails are deleted and the image is processed
					// again below.
					if (System.IO.File.Exists(folder + thumbnailFolder + thumbnailName)) {
						infoMetaData = KtmlFunctions.GetImageInfoRead(context, configFile, folder, filename);
						if ((string)infoMetaData["dateLastModified"] != "-1") {
							System.Collections.Hashtable retVal;
							retVal = new System.Collections.Hashtable();
							retVal.Add("thumbnail", AlbeLio.Common.KtFunctions.AddSuffixToPath(context.Request.Form["folder"], "/") + thumbnailFolder + thumbnailName);
							retVal.Add("orig_filename", filename);
							System.Collections.Hashtable cachedFileInfo = getfileinfo_internal(folder, filename);

							retVal.Add("size", (string)cachedFileInfo["size"]);
							retVal.Add("width", (string)cachedFileInfo["width"]);
							retVal.Add("height", (string)cachedFileInfo["height"]);

							retValues.Add(retVal);
							continue;
						} else {
							// we have whrong modified outdate metadata, so delete thumbnails
							KtmlFunctions.DeleteThumbnails(context, configFile, folder, filename);
						}
					}

					CreateKtImageInstance();
					// Clears any error left from an earlier file, so HasError below reflects only
					// this thumbnail.
					image.ClearError();
					// resize image
					if (thumbnailSize == "small") {
						image.Thumbnail(folder + filename, folder + thumbnailFolder, thumbnailName, thumbnailWidth, thumbnailHeight, true);
					}
					System.Collections.Hashtable ret;
					ret = new System.Collections.Hashtable();
					ret.Add("thumbnail", AlbeLio.Common.KtFunctions.AddSuffixToPath(context.Request.Form["folder"], "/") + thumbnailFolder + thumbnailName);
					if (image.HasError()) {
						// The second entry of the error array is used as the message shown to the
						// client.
						string[] errors = image.GetError();
						ret["thumbnail"] = "ERROR";

						System.Collections.Hashtable error = new System.Collections.Hashtable();
						error.Add("code", "KTML_IMAGE_ERROR");
						error.Add("message", errors[1]);
						ret.Add("error", error);
						// A failed thumbnail is deleted so that a later call does not reuse it as
						// a cached preview.
						KtmlFunctions.DeleteThumbnails(context, configFile, folder, filename);
					} else {
						System.Collections.Hashtable imageInfo = KtmlFunctions.GetImageInfo(context, configFile, folder, filename, image);
						if (imageInfo.ContainsKey("error")) {
							ret["thumbnail"] = "ERROR";

							System.Collections.Hashtable error = new System.Collections.Hashtable();
							error.Add("code", "KTML_IMAGE_ERROR");
							error.Add("message", imageInfo["error"]);
							ret.Add("error", error);
						}
					}
					ret.Add("orig_filename", filename);
					// Size, width and height are added even for failed entries, whenever the
					// source file exists.
					System.Collections.Hashtable fileInfo = getfileinfo_internal(folder, filename);
					ret.Add("size", (string)fileInfo["size"]);
					ret.Add("width", (string)fileInfo["width"]);
					ret.Add("height", (string)fileInfo["height"]);
					retValues.Add(ret);
				}
			}
			return retValues;
		}

		/// <summary>
		/// Takes the cached image info and falls back to the file's byte length when it holds no
		/// "size".
		/// </summary>
		private System.Collections.Hashtable getfileinfo_internal (string folder, string filename) {
			System.Collections.Hashtable fileInfo = KtmlFunctions.GetImageInfoRead(context, configFile, folder, filename);
			if (!fileInfo.ContainsKey("size")) {
				System.IO.FileInfo objFile = new System.IO.FileInfo(folder + filename);
				fileInfo.Add("size", objFile.Length.ToString());
			}
			return fileInfo;
		}

		/// <summary>
		/// Handles one file. Dimensions are cached in "&lt;name&gt;.meta" inside the thumbnail
		/// folder as "width x height x date", joined by 'x'.
		/// </summary>
		public object getfileinfo () {
			KtmlError err;

			//check if the required arguments are specified and are valid
			if (!IsArgumentSet (context.Request.Form["rel_filename"], "rel_filename")) {
				return GetError();
			}
			if (!IsArgumentValidFileName (context.Request.Form["rel_filename"], "rel_filename")) {
				return GetError();
			}
			string filename = context.Request.Form["rel_filename"];

			if (!IsArgumentSet (context.Request.Form["folder"], "folder")) {
				return GetError();
			}
			if (!IsArgumentValidFolderName (context.Request.Form["folder"], "folder")) {
				return GetError();
			}
			string folder = AlbeLio.Common.KtFunctions.AddSuffixToPath(context.Request.Form["folder"]);
			folder = AlbeLio.Common.KtFunctions.NormalizeAbsolutePath(folderName + folder);

			string thumbnailFolder = AlbeLio.Common.KtFunctions.AddSuffixToPath(KtmlFunctions.GetConfigValue(context, configFile, "KTML4_THUMBNAIL_FOLDER", KtmlConfig.KTML4_THUMBNAIL_FOLDER), "/");
			string thumbnailDir = folder + thumbnailFolder;

			// E.g. "cat.jpg" is cached as "cat.jpg.meta".
			string metadataFilename = filename + ".meta";

			if (!System.IO.File.Exists(folder + filename)) {
				err = new KtmlError("KTML_IMAGE_ERROR", new string[]{"Error reading image properties."});
				SetError(err);
				return err;
			}

			DateTime fileLastModified = System.IO.File.GetLastWriteTime(folder + filename);
			int[] imageSize = new int[2];
			if (System.IO.File.Exists(thumbnailDir + metadataFilename)) {
				// -1 marks the dimensions as unknown until the cache is parsed; a cache that fails
				// to parse keeps the current time as its date, so it is rebuilt below.
				imageSize[0] = -1;
				imageSize[1] = -1;
				DateTime dateLastModif = DateTime.Now;
				string textContent = "";
				try {
					// A read failure leaves the content empty, so the -1 sizes and the current
					// time stay.
					System.IO.TextReader tr = new System.IO.StreamReader (thumbnailDir + metadataFilename);
					textContent = tr.ReadToEnd();
					tr.Close();
				} catch (Exception) {
				}
				if (textContent.Length > 0) {
					string[] lines = textContent.Split('x');
					// Exactly three parts are expected, e.g. "640x480x" plus the date. Any other
					// count, or a part that fails to convert, keeps the defaults set above.
					if (lines.Length == 3) {
						try {
							imageSize[0] = Convert.ToInt32(lines[0]);
							imageSize[1] = Convert.ToInt32(lines[1]);
							dateLastModif = Convert.ToDateTime(lines[2]);
						} catch (Exception) {
						}
					}
				}

				// Dates are compared in their string form, which matches the form written below. A
				// stale or unparsed cache deletes the thumbnails for this file.
				if (fileLastModified.ToString() != dateLastModif.ToString()) {
					KtmlFunctions.DeleteThumbnails(context, configFile, folder, filename);
				}
			}

			// The existence test is repeated because the deletion above may have removed the
			// metadata file, which is then rebuilt here.
			if (!System.IO.File.Exists(thumbnailDir + metadataFilename)) {
				CreateKtImageInstance();
				image.ClearError();
				imageSize = image.ImageSize(folder + filename);
				if (!image.HasError()) {
					// The saved date is the file's last write time, so the next call can tell
					// whether the image changed.
					string metadataContent = imageSize[0].ToString() + "x" + imageSize[1].ToString() + "x" + fileLastModified.ToString();
					try {
						System.IO.TextWriter tr = new System.IO.StreamWriter (thumbnailDir + metadataFilename);
						tr.Write(metadataContent);
						// A failed write is ignored. The freshly read size is still returned; only
						// the caching is lost.
						tr.Close();
					} catch (Exception) {
					}
				}
			}

			// -1 remains when the cache existed but could not be parsed and was not rebuilt.
			if (imageSize[0] == -1 || imageSize[1] == -1) {
				err = new KtmlError("KTML_IMAGE_ERROR", new string[]{"Error reading image properties."});
				SetError(err);
				return err;
			}

			System.Collections.Hashtable retValue = new System.Collections.Hashtable();
			retValue.Add("width", imageSize[0].ToString());
			retValue.Add("height", imageSize[1].ToString());
			System.IO.FileInfo fileInfo = new System.IO.FileInfo(folder + filename);
			retValue.Add("size", fileInfo.Length.ToString());

			return retValue;
		}
	}



	/// <summary>
	/// Turns a module name from the request into a module instance.
	/// </summary>
	internal class KtmlModuleFactory 
	{
		public static KtmlGenericModule Create(System.Web.HttpContext context, string moduleId) 
		{
			bool customModule = true;
			KtmlGenericModule module = null;
			try {
				// The lookup ignores case, so "image" finds KtmlImageModule. A name without an
				// assembly is searched in the calling assembly and the core library, and any
				// failure falls through to the config lookup.
				Type customModuleType = Type.GetType(
					"AlbeLio.WebControls.Modules.Ktml"+moduleId+"Module",
					true, true);
				// CreateInstance with no arguments calls the parameterless constructor.
				module = (KtmlGenericModule)customModuleType.InvokeMember(null,
					System.Reflection.BindingFlags.CreateInstance,
					null,
					null,
					null);
			} catch (Exception) {
				customModule = false;
			}
			if (customModule == false) {
				System.Collections.Hashtable ktml4_props = (System.Collections.Hashtable) context.Items["ktml4_props"];
				string configFile = (string) ktml4_props["configfile"]; 
				string customAssembly = null;

				// The config lists tables with "name" and "assembly". The first name that matches
				// without regard to case wins.
				System.Collections.ArrayList customModules = KtmlFunctions.GetConfigArray(context, configFile, "KTML4_custom_modules");
				if (customModules != null) {
					for (int i = 0; i<customModules.Count; i++) {
						System.Collections.Hashtable newModule = (System.Collections.Hashtable) customModules[i];
						string name = (string) newModule["name"];
						if (name != null && name.ToLower() == moduleId.ToLower()) {
							customAssembly = (string) newModule["assembly"];
							break;
						}
					}
				}
				if (customAssembly != null) {
					string assemblyPath = KtmlFunctions.GetServerAbsolutePath(context, customAssembly.Trim());

					// Loading and type lookup here are not caught, so a bad path or type name
					// reaches the caller.
					System.Reflection.Assembly myAssembly = System.Reflection.Assembly.LoadFrom(assemblyPath);
					Type customModuleType = myAssembly.GetType(
						"AlbeLio.WebControls.Modules.Ktml"+moduleId+"Module",
						true, true);
					module = (KtmlGenericModule)customModuleType.InvokeMember(null,
						System.Reflection.BindingFlags.CreateInstance,
						null,
						null,
						null);
				} else {
					// Reached when the name matches neither a built-in type nor any configured
					// entry.
					throw new Exception("Module Not found!");

				}
			}
			try { // set the Module ID property
				Type objectType;
				objectType = module.GetType();
				// Sets ModuleID to the upper-cased request name, e.g. "image" becomes "IMAGE",
				// replacing any value the constructor set. A failure is ignored and the module is
				// still returned.
				objectType.InvokeMember("ModuleID",
					System.Reflection.BindingFlags.SetProperty,
					null,
					module,
					new object[] {moduleId.ToUpper()});
			} catch (Exception) {
			}
			return module;
		}
	}
}
