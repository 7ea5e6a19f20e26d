/*
 * Validates a file-manager service request against per-editor settings kept in session state,
 * before any module runs. SetGlobalKtmlForId must run first. It finds the settings for the given
 * id under the session key "ktml4", builds a map of allowed operations, and stores the settings in
 * the request's Items under "ktml4_props". CheckPlugin, CheckEntryData and the private path checks
 * all read that entry. CheckPlugin tests the module and method against the map. CheckEntryData
 * resolves submode and path fields under the configured upload folder, then checks prefix,
 * rejected folder names, extension and depth, returning a KtmlError on the first failure or null
 * when all pass.
 */
namespace AlbeLio.WebControls
{
	using System;
	using System.Collections;
	using System.Web;

	using AlbeLio.Common;

	/// <summary>
	/// Summary description for KtmlSecurity.
	/// </summary>
	internal class KtmlSecurity
	{
		/// <summary>
		/// Holds the most recent failure recorded through SetError; the public checks also hand
		/// that same error straight back to their caller.
		/// </summary>
		private KtmlError errorObj;
		/// <summary>
		/// Request whose Session, Items, Form and QueryString every check reads; the same context
		/// is shared with the service provider that creates this object.
		/// </summary>
		private HttpContext context;

		public KtmlSecurity(HttpContext context)
		{
			this.context = context;
			this.errorObj = null;
		}

		/// <summary>
		/// Returns null on success, or a NET_KTML_INVALID_SESSION error when id is null, the
		/// session has no "ktml4" table, or that table lacks the id; on failure
		/// Items["ktml4_props"] is cleared so later checks in this request find no settings.
		/// </summary>
		public KtmlError SetGlobalKtmlForId(string id)
		{
			KtmlError error = null;
			Hashtable allProps = (Hashtable)context.Session["ktml4"];

			if (id != null && allProps != null && allProps.ContainsKey(id))
			{
				Hashtable props = (Hashtable) allProps[id];
				// The id is stored with the settings so CheckPlugin can name it in errors and the
				// provider's savetosession step can find the session entry again.
				props["id"] = id;
	
				/**
				 * Create a Hashtable like this one:
				 * 
				 *  "file" => (
				 *  	"folder" => ("delete", "create", "read")
				 *  	"file" => ("upload", "delete")
				 *  )
				 *  "image" => (
				 *  	"folder" => ("delete", "create", "read")
				 *  	"image" => ("createpreview", "getfileinfo")
				 *  	"file" => ("upload", "delete")
				 *  )
				 */
			
				Hashtable moduleRights = new Hashtable();

				// The right lists are rebuilt on every call because the loop below inserts into them,
				// and shared lists would keep growing.
				Hashtable forModule = new Hashtable();
				forModule.Add("folder", new ArrayList(new string[]{"delete", "create", "read"}));
				forModule.Add("file", new ArrayList(new string[]{"upload", "delete"}));
				moduleRights.Add("file", forModule);
			
				forModule = new Hashtable();
				forModule.Add("folder", new ArrayList(new string[]{"delete", "create", "read"}));
				forModule.Add("image", new ArrayList(new string[]{"createpreview", "getfileinfo"}));
				forModule.Add("file", new ArrayList(new string[]{"upload", "delete"}));
				moduleRights.Add("image", forModule);
			
				// Maps a sub-area name ("folder", "file", "image" or a custom module name) to its
				// allowed operation list; stored as "modulerights" and read by CheckPlugin.
				Hashtable methods = new Hashtable();
				// Each entry names a module granted to this editor; an entry with neither a
				// built-in nor a matching custom definition adds nothing.
				ArrayList rights = (ArrayList) props["rights"];
				for (int i=0;i<rights.Count;i++)
				{
					string method = (string) rights[i];
					if (moduleRights.ContainsKey(method))
					{
						Hashtable cur = (Hashtable) moduleRights[method];
						IEnumerator en = cur.Keys.GetEnumerator();
						while (en.MoveNext())
						{
							string key = (string) en.Current;
							ArrayList ar = (ArrayList) cur[key];
							if (!methods.ContainsKey(key))
							{
								methods[key] = ar;
							}
							else
							{
								// When two granted modules share a sub-area, the earlier list is
								// placed in front of the new one. Example: rights ["file","image"]
								// first give folder=[delete,create,read]; "image" then makes
								// folder=[delete,create,read,delete,create,read]; duplicates do no
								// harm because CheckPlugin only tests Contains.
								ArrayList ar2 = (ArrayList) methods[key];
								ar.InsertRange(0,ar2);
								methods[key] = ar;
							}
						}
					}
			
					// The custom module list is read again for each granted right; an entry
					// matches when its trimmed lower-case name equals the right as stored, so a
					// right containing capitals matches no custom entry.
					string configFile = (string) props["configfile"];
					ArrayList customPlugins = KtmlFunctions.GetConfigArray(context, configFile, "KTML4_custom_modules");
					if (customPlugins != null)
					{
						for (int j=0;j<customPlugins.Count;j++)
						{
							Hashtable customPlugin = (Hashtable) customPlugins[j];
							string name = (string) customPlugin["name"];
							if (name != null)
							{
								name = name.Trim().ToLower();
								if (method == name)
								{
									string curMethods = (string) customPlugin["methods"];
									if(curMethods != null)
									{
										// Split entries are trimmed, so "a, b" yields "a" and "b".
										string[] m = curMethods.Split(',');
										ArrayList trimmedMethods = new ArrayList();
										for(int k = 0; k < m.Length; k++)
										{
											trimmedMethods.Add(m[k].Trim());
										}
										// Assignment replaces whatever list is already stored
										// under that name: a custom entry named "file" overrides
										// the built-in file operations added just above in the
										// same iteration.
										methods[name] = trimmedMethods;
									}
								}
							}
						}
					}

				}

				props["modulerights"] = methods;
				// Items lasts only for the current request, so this method has to run again for
				// every request before the other checks.
				context.Items["ktml4_props"] = props;
			}
			else
			{
				context.Items["ktml4_props"] = null;
				error = new KtmlError ("NET_KTML_INVALID_SESSION", new string[]{});
			}

			return error;
		}

		/// <summary>
		/// Allows at most one folder level below the upload folder: the remainder after the upload
		/// path is split on both separators and depth is the part count minus one. Example: "a/"
		/// gives ["a",""], depth 1, passes; "a/b/" gives three parts, depth 2, fails. Relies on
		/// folderName being at least as long as the upload path, which the prefix checks run before
		/// it ensure.
		/// </summary>
		private bool CheckFolderDepth(string folderName, string submode)
		{
			Hashtable ktml4_props = (Hashtable) context.Items["ktml4_props"];
			Hashtable properties = (Hashtable) ktml4_props["properties"];
			
			Hashtable media = (Hashtable) properties[submode];
			string uploadPath = KtFunctions.NormalizeAbsolutePath((string) media["UploadFolder"]);
			string relPath = folderName.Substring(uploadPath.Length);
			string[] crtParts = relPath.Split('\\','/');
			int depth = crtParts.Length - 1;

			if (depth > 1)
			{
				return false;
			}
			return true;
		}

		/// <summary>
		/// Passes only if the path starts with the normalized upload folder, compared
		/// case-insensitively, and no non-empty segment is in the rejected list. Segments are
		/// lower-cased before the lookup, so list entries match only when stored in lower case; the
		/// upload path's own segments are tested too.
		/// </summary>
		private bool CheckFolderName(string folderName, string submode)
		{
			Hashtable ktml4_props = (Hashtable) context.Items["ktml4_props"];
			Hashtable properties = (Hashtable) ktml4_props["properties"];
			
			Hashtable media = (Hashtable) properties[submode];
			string uploadPath = KtFunctions.NormalizeAbsolutePath((string) media["UploadFolder"]);

			if (!folderName.ToLower().StartsWith(uploadPath.ToLower()))
			{
				return false;
			}

			// Rejected names always come from the "filebrowser" section, whatever the submode.
			media = (Hashtable) properties["filebrowser"];
			if (media.ContainsKey("RejectedFolders"))
			{
				ArrayList rejectedFolder = (ArrayList) media["RejectedFolders"];
				if (rejectedFolder.Count > 0)
				{
					string[] crtParts = folderName.Split('\\','/');
					foreach (string crtPart in crtParts)
					{
						string crtTest = crtPart.ToLower();
						if (crtTest != "")
						{
							if (rejectedFolder.Contains(crtTest))
							{
								return false;
							}
						}
					}
				}
			}

			return true;
		}

		/// <summary>
		/// Three tests in order: upload-folder prefix, extension allow-list, then the containing
		/// folder through CheckFolderName, so a file inside a rejected folder fails even when its
		/// name is valid.
		/// </summary>
		private bool CheckFileName(string fileName, string submode)
		{
			Hashtable ktml4_props = (Hashtable) context.Items["ktml4_props"];
			Hashtable properties = (Hashtable) ktml4_props["properties"];
			
			Hashtable media = (Hashtable) properties[submode];
			string uploadPath = KtFunctions.NormalizeAbsolutePath((string) media["UploadFolder"]);

			if (!fileName.ToLower().StartsWith(uploadPath.ToLower()))
			{
				return false;
			}

			// GetExtension gives ".JPG" for "photo.JPG"; trimming, lower-casing and dropping the
			// dot yield "jpg", and a name without an extension yields "" and is rejected below.
			string extension = System.IO.Path.GetExtension(fileName).Trim().ToLower();
			extension = (extension != "")?extension.Substring(1):"";

			ArrayList allExtensions = new ArrayList();
			if (media.Contains("AllowedFileTypes"))
			{
				ArrayList allowedExtensions = (ArrayList) media["AllowedFileTypes"];
				allExtensions.AddRange(allowedExtensions);
			}

			// When a "media" section has its own list and its raw UploadFolder string equals the
			// "file" section's, the allowed set is rebuilt as the union of both lists whatever the
			// submode, replacing the list gathered above.
			if (properties.ContainsKey("media"))
			{
				Hashtable image = (Hashtable) properties["media"];
				if (image.ContainsKey("AllowedFileTypes"))
				{
					Hashtable file = (Hashtable) properties["file"];
					string crtFilePath = (string) file["UploadFolder"];
					string crtMediaPath = (string) image["UploadFolder"];
					if (crtFilePath == crtMediaPath)
					{
						ArrayList imgExtensions = (ArrayList) image["AllowedFileTypes"];
						ArrayList fileExtensions = (ArrayList) file["AllowedFileTypes"];
						allExtensions = new ArrayList();
						allExtensions.AddRange(imgExtensions);
						allExtensions.AddRange(fileExtensions);
					}
				}
			}


			// ArrayList.Contains compares strings case-sensitively, so allow-list entries match
			// only in lower case.
			if(extension == "" || !allExtensions.Contains(extension))
			{
				return false;
			}
			
			string absoluteFilePath = KtFunctions.NormalizeAbsolutePath(System.IO.Path.GetDirectoryName(fileName));
			if(!CheckFolderName(absoluteFilePath, submode))
			{
				return false;
			}

			return true;
		}
		
		/// <summary>
		/// Requires SetGlobalKtmlForId to have succeeded in this request. The module must be a key
		/// of the rights map, so request modules are matched against sub-area names such as
		/// "folder" or "file"; a null methodName checks the module alone.
		/// </summary>
		public KtmlError CheckPlugin(string module, string methodName)
		{
			Hashtable ktml4_props = (Hashtable) context.Items["ktml4_props"];
			Hashtable moduleRights = (Hashtable) ktml4_props["modulerights"];

			if (!moduleRights.ContainsKey(module))
			{
				KtmlError e = new KtmlError("KTML_SECURITY_MODULE_NOTREG", new string[]{module, (string)ktml4_props["id"]});
				SetError (e);
				return e;
			}
			else
			{
				ArrayList methods = (ArrayList) moduleRights[module];
				if (methodName != null)
				{
					if (!methods.Contains(methodName))
					{
						KtmlError e =  new KtmlError("KTML_SECURITY_METHOD_NOTSUP", new string[]{methodName, module, (string)ktml4_props["id"]});
						SetError (e);
						return e;
					}
				}
			}

			return null;
		}

		/// <summary>
		/// Works out a submode, then checks each path argument present in the request, stopping at
		/// the first failure. Form fields are read before query fields, but a query submode for a
		/// file upload is assigned later and so wins when both are sent.
		/// </summary>
		public KtmlError CheckEntryData()
		{
			string submode = "";
			bool subFailed = false;
			bool subSet = false;

			if (context.Request.Form["module"] != null)
			{
				if (context.Request.Form["module"] == "file" || context.Request.Form["module"] == "folder")
				{
					if (context.Request.Form["submode"] != null && context.Request.Form["submode"] != "")
					{
						submode = context.Request.Form["submode"].ToLower();
						subSet = true;
					}
					else
					{
						subFailed = true;
					}
				}
			}

			if (context.Request.QueryString["module"] != null && context.Request.QueryString["method"] != null)
			{
				if (context.Request.QueryString["module"] == "file" && context.Request.QueryString["method"] == "upload")
				{
					if (context.Request.QueryString["submode"] != null && context.Request.QueryString["submode"] != "")
					{
						submode = context.Request.QueryString["submode"].ToLower();
						subSet = true;
					}
					else
					{
						subFailed = true;
					}
				}
			}

			// A missing submode from either source fails the request, even when the other source
			// supplied one.
			if (subFailed)
			{
				KtmlError e =  new KtmlError("KTML_SECURITY_FAILED", new string[]{"submode"});
				SetError (e);
				return e;
			}
			
			// Only "file" and "media" are accepted as submodes; values are already lower-cased.
			if (subSet && submode != "file" && submode != "media")
			{
				KtmlError e =  new KtmlError("KTML_SECURITY_FAILED", new string[]{"submode"});
				SetError (e);
				return e;
			}
			
			// The image module always uses the media settings, set after the submode checks so it
			// needs no submode argument.
			if (context.Request.Form["module"] != null)
			{
				if (context.Request.Form["module"] == "image")
				{
					submode = "media";
				}
			}
			Hashtable ktml4_props = (Hashtable) context.Items["ktml4_props"];
			Hashtable properties = (Hashtable) ktml4_props["properties"];

			if (submode != "")
			{
				if (!properties.ContainsKey(submode))
				{
					KtmlError e =  new KtmlError("KTML_SECURITY_FAILED", new string[]{"submode"});
					SetError (e);
					return e;
				}

				Hashtable media = (Hashtable) properties[submode];
				// The section must hold exactly the string "true"; a missing value or "True"
				// fails.
				if ((string) media["AllowedModule"] != "true")
				{
					KtmlError e =  new KtmlError("KTML_SECURITY_FAILED", new string[]{"submode"});
					SetError (e);
					return e;
				}
			}

			string dbFolder = null;
			if (context.Request.Form["folder"] != null)
			{
				dbFolder = context.Request.Form["folder"].Trim();
			}
			else if (context.Request.QueryString["folder"] != null)
			{
				dbFolder = context.Request.QueryString["folder"].Trim();
			}
			if (dbFolder != null)
			{
				// A folder argument requires a module that sets a submode, whose settings hold the
				// upload folder.
				if (submode == "")
				{
					KtmlError e =  new KtmlError("KTML_SECURITY_FAILED", new string[]{"submode"});
					SetError (e);
					return e;
				}
				Hashtable media = (Hashtable) properties[submode];
				string uploadPath = (string) media["UploadFolder"];
				// The folder argument is appended to the raw upload path and normalized, then
				// checked for prefix and rejected names before depth, because the depth check
				// needs the prefix to hold.
				string folder = KtFunctions.NormalizeAbsolutePath(uploadPath + dbFolder);
				if (!CheckFolderName(folder, submode))
				{
					KtmlError e =  new KtmlError("KTML_SECURITY_FAILED", new string[]{"folder"});
					SetError (e);
					return e;
				}
				if (!CheckFolderDepth(folder, submode))
				{
					KtmlError e =  new KtmlError("KTML_SECURITY_FAILED", new string[]{"folder"});
					SetError (e);
					return e;
				}
			}

			// The new name is passed through ReplaceSpecialChars before checking, so the test
			// applies to the name in the form it is stored under.
			if (context.Request.Form["new_foldername"] != null)
			{
				Hashtable media = (Hashtable) properties[submode];
				string uploadPath = (string) media["UploadFolder"];
				string newFolder = context.Request.Form["new_foldername"].Trim();
				string folder;
				if (dbFolder != null)
				{
					folder = KtFunctions.NormalizeAbsolutePath(uploadPath + dbFolder) + KtFunctions.ReplaceSpecialChars(newFolder, "folder");
				}
				else
				{
					folder = uploadPath + KtFunctions.ReplaceSpecialChars(newFolder, "folder");
				}
				if (!CheckFolderName(folder, submode))
				{
					KtmlError e =  new KtmlError("KTML_SECURITY_FAILED", new string[]{"new_foldername"});
					SetError (e);
					return e;
				}
			}
			
			if (context.Request.Form["old_foldername"] != null)
			{
				Hashtable media = (Hashtable) properties[submode];
				string uploadPath = (string) media["UploadFolder"];
				string oldFolder = context.Request.Form["old_foldername"].Trim();
				string folder;
				if (dbFolder != null)
				{
					folder = KtFunctions.NormalizeAbsolutePath(uploadPath + dbFolder) + KtFunctions.ReplaceSpecialChars(oldFolder, "folder");
				}
				else
				{
					folder = uploadPath + KtFunctions.ReplaceSpecialChars(oldFolder, "folder");
				}
				if (!CheckFolderName(folder, submode))
				{
					KtmlError e =  new KtmlError("KTML_SECURITY_FAILED", new string[]{"old_foldername"});
					SetError (e);
					return e;
				}
			}
			
			if (context.Request.Form["new_filefolder"] != null)
			{
				Hashtable media = (Hashtable) properties[submode];
				string uploadPath = (string) media["UploadFolder"];
				string newFolder = context.Request.Form["new_filefolder"].Trim();

				// The target folder for a file is checked for prefix and rejected names only, not
				// depth.
				string absoluteFilePath = KtFunctions.NormalizeAbsolutePath(uploadPath + newFolder);
				
				if(!CheckFolderName(absoluteFilePath, submode))
				{
					KtmlError e =  new KtmlError("KTML_SECURITY_FAILED", new string[]{"new_filefolder"});
					SetError (e);
					return e;
				}
			}

			if (context.Request.Form["filename"] != null)
			{
				Hashtable media = (Hashtable) properties[submode];
				string uploadPath = (string) media["UploadFolder"];

				string newFile = context.Request.Form["filename"].Trim();
				
				// Depth here counts the file name as a segment: "a/x.jpg" gives depth 1 and
				// passes, "a/b/x.jpg" gives depth 2 and fails, so a file may sit at most one
				// folder below the upload root.
				string absoluteFilePath = KtFunctions.NormalizeAbsoluteFilePath(uploadPath + newFile);
				if(!CheckFileName(absoluteFilePath, submode))
				{
					KtmlError e =  new KtmlError("KTML_SECURITY_FAILED", new string[]{"filename"});
					SetError (e);
					return e;
				}
				if(!CheckFolderDepth(absoluteFilePath, submode))
				{
					KtmlError e =  new KtmlError("KTML_SECURITY_FAILED", new string[]{"filename"});
					SetError (e);
					return e;
				}
			}
			
			if (context.Request.Form["rel_filename"] != null)
			{
				Hashtable media = (Hashtable) properties[submode];
				string uploadPath = (string) media["UploadFolder"];
				// The folder read above, from the form or the query string; without one the names
				// are checked under the upload root.
				string folder = KtFunctions.NormalizeAbsolutePath(uploadPath + dbFolder);
			
				string newFiles = context.Request.Form["rel_filename"].Trim();
				
				// Several names arrive joined by '|'; each is sanitized and checked in the
				// resolved folder, and the first name that fails rejects the whole request.
				string[] files = newFiles.Split('|');
				foreach (string f in files)
				{
					string newFile = f;
					newFile = KtFunctions.ReplaceSpecialChars(newFile, "file");
					string absoluteFilePath = folder + newFile;
					if(!CheckFileName(absoluteFilePath, submode))
					{
						KtmlError e =  new KtmlError("KTML_SECURITY_FAILED", new string[]{"rel_filename"});
						SetError (e);
						return e;
					}
				}

			}

			return null;
		}


		private void SetError(KtmlError error)
		{
			this.errorObj = error;
		}

		private KtmlError GetError()
		{
			return errorObj;
		}
	}
}
