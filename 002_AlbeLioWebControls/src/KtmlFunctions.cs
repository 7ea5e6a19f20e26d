using System;
using System.Collections;
using System.Text.RegularExpressions;
using System.Web;
using System.Configuration;
using System.Xml;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using AlbeLio.Common.Lib;
using AlbeLio.Common;

namespace AlbeLio.WebControls
{
	internal class KtmlFunctions
	{
		#region public methods
		/// <summary>
		/// Deletes the thumbnails derived from oldName inside folder's thumbnail subfolder, and its
		/// .meta cache. A null or empty oldName does nothing.
		/// </summary>
		public static void DeleteThumbnails(HttpContext context,string configFile,string folder, string oldName)
		{
			folder=KtFunctions.AddSuffixToPath(folder);
			string thumbFolder=KtFunctions.AddSuffixToPath(GetConfigValue(context, configFile, "KTML4_THUMBNAIL_FOLDER", KtmlConfig.KTML4_THUMBNAIL_FOLDER),"/");
			// Thumbnail and .meta paths are built by joining this prefix to bare file names with
			// plain concatenation.
			string path=folder+thumbFolder;

			if(oldName!=null && oldName!="")
			{
				string name=Path.GetFileNameWithoutExtension(oldName);
				string ext=Path.GetExtension(oldName);
				if(ext!="")
				{
					// Drops the leading dot, so ".jpg" becomes "jpg" before it is quoted into the
					// pattern.
					ext = ext.Remove(0, 1);
				}

				// Thumbnails are named "name_WIDTHxHEIGHT.ext", so for "photo.jpg" this matches
				// "photo_120x90.jpg" but not "myphoto_120x90.jpg"; the name and extension are quoted
				// so dots and other regex characters match literally.
				string regex = "^" + KtFunctions.PregQuote(name) + "_\\d+x\\d+";
				// For a name without an extension the pattern is "^name_\d+x\d+$", so only
				// extensionless thumbnails match.
				if(ext!="")
				{
					regex+="\\."+KtFunctions.PregQuote(ext);
				}
				regex+="$";
				
				KtFolder objFolder = new KtFolder();
				Hashtable folderContents = objFolder.Read(path, false);
				
				// If the folder listing fails, nothing is deleted.
				if(!objFolder.HasError())
				{
					// The listing's "files" entry maps keys to per-file Hashtables whose "name"
					// holds the bare file name.
					Hashtable files = (Hashtable)folderContents["files"];
					foreach(string key in files.Keys)
					{
						Hashtable currentFile = (Hashtable)files[key];
						if(KtFunctions.PregTest(regex, (string)currentFile["name"]))
						{
							try
							{
								// A failed delete is ignored so the remaining matches are still
								// tried.
								File.Delete(path+((string)currentFile["name"]));
							}
							catch(Exception)
							{
							}
						}
						DeleteImageInfo(context, configFile, folder, oldName);
					}
				}
			}
		}
		
		/// <summary>
		/// Removes "&lt;filename&gt;.meta" from the thumbnail subfolder. Unlike its siblings,
		/// folder is used as given, not passed through AddSuffixToPath, so callers pass it already
		/// prepared, as DeleteThumbnails does.
		/// </summary>
		public static void DeleteImageInfo(HttpContext context,string configFile, string folder,string filename)
		{
			string thumbFolder=KtFunctions.AddSuffixToPath(GetConfigValue(context, configFile, "KTML4_THUMBNAIL_FOLDER", KtmlConfig.KTML4_THUMBNAIL_FOLDER),"/");
			string path=folder+thumbFolder;
			
			string infoFile = filename+".meta";
				
			try
			{
				File.Delete(path+infoFile);
			}
			catch(Exception)
			{
			}
		}
		
		/// <summary>
		/// Returns "width", "height" and "dateLastModified" as strings, each "-1" until known. A
		/// .meta whose date matches the source's last write time is used as is. A stale or
		/// malformed one triggers DeleteThumbnails, which also removes the .meta, so the size is
		/// measured again with imageObj and written back. For a 640x480 photo.jpg the cache holds
		/// "640x480x" followed by the write time's ToString text.
		/// </summary>
		public static Hashtable GetImageInfo(HttpContext context,string configFile, string folder,string orig_filename,KtImage imageObj)
		{
			string thumbFolder=KtFunctions.AddSuffixToPath(GetConfigValue(context, configFile, "KTML4_THUMBNAIL_FOLDER", KtmlConfig.KTML4_THUMBNAIL_FOLDER),"/");
			folder=KtFunctions.AddSuffixToPath(folder);
			string path=folder+thumbFolder;
			
			string infoFile = orig_filename+".meta";
			
			Hashtable result=new Hashtable();
			result["width"]="-1";
			result["height"]="-1";
			result["dateLastModified"]="-1";
			
			// The thumbnail folder is created on demand. If that fails, the second entry of the
			// folder's error array is returned under "error" with sizes still "-1".
			if(!System.IO.Directory.Exists(path))
			{
				KtFolder objFolder = new KtFolder();
				objFolder.Create(path);
				if(objFolder.HasError())
				{
					string[] errors = objFolder.GetError();
					result["error"]=errors[1];
					return result;
				}
			}
			
			DateTime orig_date = File.GetLastWriteTime(folder+orig_filename);
			
			if(File.Exists(path+infoFile))
			{
				string dims="";
				try
				{
					StreamReader sr=new StreamReader(path+infoFile);
					dims=sr.ReadToEnd();
					sr.Close();
				}
				catch(Exception)
				{
				}
				if(dims.Length>0)
				{
					string[] dims_arr=dims.Split(new char[]{'x'});
					// The cache is accepted only when splitting on 'x' gives exactly width, height
					// and date, with neither size "-1".
					if(dims_arr.Length==3 && dims_arr[0]!="-1" && dims_arr[1]!="-1")
					{
						DateTime source_date;
						// An unreadable date gives DateTime.MinValue, which never matches, so the
						// cache is rebuilt.
						DateTime.TryParse(dims_arr[2], out source_date);
						if(orig_date.ToString()==source_date.ToString())
						{
							result["width"]=dims_arr[0];
							result["height"]=dims_arr[1];
							result["dateLastModified"]=orig_date.ToString();
							return result;
						}
						else
						{
							DeleteThumbnails(context, configFile, folder, orig_filename);
						}
					}
					else
					{
						DeleteThumbnails(context, configFile, folder, orig_filename);
					}
				}
			}

			// Reached when no cache existed or the DeleteThumbnails call above just removed it.
			if(!System.IO.File.Exists(path+infoFile))
			{
				// A caller-supplied image object is reused after clearing errors left by earlier
				// calls; otherwise a new one is configured from settings, defaulting to ".net".
				if(imageObj!=null)
				{
					imageObj.ClearError();
				}
				else
				{
					imageObj = new KtImage();
					
					string imageLib = GetConfigValue(context, configFile, "KT_prefered_image_lib", ".net");
					
					imageObj.SetPreferredLib(imageLib);
					if(imageLib=="imagemagick")
					{
						string exec_path = "";
						// For imagemagick, a non-empty session value for the executable path takes
						// precedence over the configured path.
						if(context.Session["ktml4_filebrowser_ExecPath"]!=null && ((string)context.Session["ktml4_filebrowser_ExecPath"])!="")
						{
							exec_path=(string)context.Session["ktml4_filebrowser_ExecPath"];
						}
						else
						{
							exec_path=GetConfigValue(context, configFile, "KT_prefered_imagemagick_path", "");
						}
						imageObj.AddCommand(exec_path);
					}
				}
				// Index 0 is width and index 1 is height, as written to the cache below.
				int[] dims = imageObj.ImageSize(folder+orig_filename);
				
				if(!imageObj.HasError())
				{
					string content;
					content = dims[0].ToString() + "x" + dims[1].ToString()+"x"+orig_date.ToString();
					
					// A cache write failure is ignored; the measured sizes are still returned.
					try
					{
						StreamWriter sw = new StreamWriter(path+infoFile);
						sw.Write(content);
						sw.Close();
					}
					catch(Exception)
					{
					}
					result["width"]=dims[0].ToString();
					result["height"]=dims[1].ToString();
					result["dateLastModified"]=orig_date.ToString();
				}
				else
				{
					// Clears the error so a caller-supplied object stays usable; the result keeps
					// its "-1" values.
					imageObj.ClearError();
				}
			}

			return result;
		}
		
		/// <summary>
		/// Read-only counterpart of GetImageInfo: it never creates the folder or measures the image
		/// when no .meta exists. "size" (byte length) is added only for a well-formed cache. A
		/// malformed cache or unparsable date hands off to GetImageInfo, whose result has no
		/// "size". A date mismatch returns "-1" sizes along with the size.
		/// </summary>
		public static Hashtable GetImageInfoRead(HttpContext context, string configFile, string folder,string orig_filename)
		{
			string thumbFolder=KtFunctions.AddSuffixToPath(GetConfigValue(context, configFile, "KTML4_THUMBNAIL_FOLDER", KtmlConfig.KTML4_THUMBNAIL_FOLDER),"/");
			folder=KtFunctions.AddSuffixToPath(folder);
			string path=folder+thumbFolder;
			
			string infoFile = orig_filename+".meta";
			
			Hashtable result = new Hashtable();
			result["width"]="-1";
			result["height"]="-1";
			result["dateLastModified"]="-1";
			
			DateTime orig_date = File.GetLastWriteTime(folder+orig_filename);
			
			if(File.Exists(path+infoFile))
			{
				string dims="";
				try
				{
					StreamReader sr=new StreamReader(path+infoFile);
					dims=sr.ReadToEnd();
					sr.Close();
				}
				catch(Exception)
				{
				}
				if(dims.Length>0)
				{
					string[] dims_arr=dims.Split(new char[]{'x'});
					if(dims_arr.Length==3 && dims_arr[0]!="-1" && dims_arr[1]!="-1")
					{
						FileInfo fileInfo = new FileInfo(folder+orig_filename);
						result.Add("size", fileInfo.Length.ToString());
						
						DateTime source_date;
						if(!DateTime.TryParse(dims_arr[2], out source_date))
						{
							return GetImageInfo(context, configFile, folder, orig_filename, null);
						}
						if(orig_date.ToString()==source_date.ToString())
						{
							result["width"]=dims_arr[0].ToString();
							result["height"]=dims_arr[1].ToString();
							result["dateLastModified"]=orig_date.ToString();
						}
					}
					else
					{
						return GetImageInfo(context, configFile, folder, orig_filename, null);
					}
				}
			}

			return result;
		}

		
		/// <summary>
		/// Hashes the UTF-8 bytes of the compact serialization (no indentation or newlines) and
		/// returns 32 lowercase hex characters.
		/// </summary>
		public static string ComputeMD5ForObject(object obj)
		{
			byte[] buffer = System.Text.Encoding.UTF8.GetBytes(SerializeObjectToScript(obj));
			MD5 md5 = new MD5CryptoServiceProvider();
			byte[] md5bytes = md5.ComputeHash(buffer);
			string result = "";
			
			foreach (byte currByte in md5bytes) 
			{
				// ToString("x") gives one digit for bytes below 16, so 0x0a would become "a"; the
				// padding keeps it "0a" and every byte two characters wide.
				if(currByte < 16) 
				{
					result = result + "0" + currByte.ToString("x");
				}
				else
				{
					result += currByte.ToString("x");
				}
			}
		
			return result;
		}
		
		public static string SerializeObjectToScript(object obj)
		{
			return SerializeObjectToScript(obj, "", "", "");
		}
	
		/// <summary>
		/// Dispatches on the exact runtime type name, so subclasses of the listed types fall to the
		/// default branch. obj must not be null, since GetType is called on it. tabString is the
		/// indent unit, newLineString the line break, and appendForEachLine the current indentation
		/// prefix.
		/// </summary>
		public static string SerializeObjectToScript(object obj,string tabString, string newLineString, string appendForEachLine)
		{
			string type = obj.GetType().ToString();
			
			switch(type)
			{
				case "System.Collections.Hashtable":
					Hashtable h = (Hashtable)obj;
					return SerializeHashtableToScript(h, tabString, newLineString, appendForEachLine);
					
				case "System.Collections.ArrayList":
					ArrayList al = (ArrayList)obj;
					return SerializeArrayListToScript(al, tabString, newLineString, appendForEachLine);

				case "System.String":
					return "'"+KtFunctions.EscapeJs(obj.ToString())+"'";
					
				case "System.Boolean":
					return obj.ToString().ToLower();
					
				case "System.Int32":
					// Integers are quoted, so 5 becomes '5' and reads back as a string.
					return "'"+obj.ToString()+"'";
					
				case "System.String[]":
					string[] s=(string[])obj;
					return SerializeStringArrayToScript(s, tabString, newLineString, appendForEachLine);
					
				default:
					return "'"+obj.ToString()+"'";
			}
		}
		
		/// <summary>
		/// With tabString "  " and newLineString "\n", a table holding a=1 becomes "{\n  'a':
		/// '1'\n}". Nested values get the prefix plus one tab, so their closing brace lines up
		/// under their key. Keys must be strings, as the foreach casts them.
		/// </summary>
		public static string SerializeHashtableToScript(Hashtable h, string tabString, string newLineString, string appendForEachLine)
		{
			string result="";

			if(h.Keys.Count==0) return "{}";

			result+="{"+newLineString;

			int j=0;
			foreach(string key in h.Keys)
			{
				result+=appendForEachLine+tabString+"'"+key+"': "+SerializeObjectToScript(h[key],tabString, newLineString, appendForEachLine+tabString);
				j++;

				// A comma goes only between entries, never after the last.
				if(j<h.Keys.Count)
				{
					result+=", "+newLineString;
				}
				else
				{
					result+=newLineString;
				}
			}

			result+=appendForEachLine+"}";

			return result;
		}
		
		public static string SerializeStringArrayToScript(string[] s, string tabString, string newLineString, string appendForEachLine)
		{
			string result="";

			// This guard also keeps s[s.Length-1] below from indexing -1. An empty array yields
			// the same "{}" text as an empty Hashtable.
			if(s.Length==0) return "{}";

			result+="["+newLineString;

			// All but the last element get a trailing comma; the last is written after the loop
			// without one.
			for(int i=0;i<s.Length-1;i++)
			{
				result+=appendForEachLine+tabString+"'"+KtFunctions.EscapeJs(s[i])+"', "+newLineString;
			}
			result+=appendForEachLine+tabString+"'"+KtFunctions.EscapeJs(s[s.Length-1])+"'"+newLineString;

			result+=appendForEachLine+"]";

			return result;
		}

		
		/// <summary>
		/// Elements are serialized with the unchanged prefix, so nested structures here are not
		/// indented one level deeper as Hashtable values are.
		/// </summary>
		public static string SerializeArrayListToScript(ArrayList al, string tabString, string newLineString, string appendForEachLine)
		{
			string result="";

			if(al.Count==0) return "{}";

			result+="["+newLineString;

			for(int i=0;i<al.Count-1;i++)
			{
				result+=appendForEachLine+tabString+SerializeObjectToScript(al[i],tabString, newLineString, appendForEachLine)+", "+newLineString;
			}
			result+=appendForEachLine+tabString+SerializeObjectToScript(al[al.Count-1],tabString, newLineString, appendForEachLine)+newLineString;

			result+=appendForEachLine+"]";

			return result;
		}
		
		/// <summary>
		/// allowable_tags may be "&lt;b&gt;&lt;i&gt;" or "b,i"; both become the list b,i. Tag names
		/// are lowercased before lookup, so entries must be lowercase. For example,
		/// "&lt;p&gt;x&lt;b&gt;y&lt;/b&gt;&lt;/p&gt;" with "&lt;b&gt;" gives
		/// "x&lt;b&gt;y&lt;/b&gt;". An empty list becomes one empty entry that no \w+ name equals,
		/// so every tag is removed.
		/// </summary>
		public static string StripTags(string text, string allowable_tags)
		{
			allowable_tags=allowable_tags.Replace("><", ",");
			allowable_tags=allowable_tags.Replace("<", "");
			allowable_tags=allowable_tags.Replace(">", "");

			ArrayList allowable_tags_a = new ArrayList(allowable_tags.Split(','));

			MatchCollection matches = KtFunctions.PregMatch(@"<(/?)(\w+)[^>]*>", text);

			foreach(Match currentMatch in matches)
			{
				string el = currentMatch.Groups[2].Captures[0].Value.ToLower();
				if(!allowable_tags_a.Contains(el))
					text=text.Replace(currentMatch.Value, "");
			}

			return text;
		}

		public static bool IsImage(string fileName)
		{
			// Comparison is case-insensitive. A file without an extension yields "", which is not
			// in the list, so it returns false.
			string ext = System.IO.Path.GetExtension(fileName).ToLower();
			if(ext!="")
			{
				ext = ext.Remove(0, 1);
			}

			ArrayList imageExtensions = new ArrayList(new string[]{"gif", "xbm", "png", "jpeg", "jpg", "jpe", "jfif", "tiff", "tif", "bmp"});
			
			if(imageExtensions.Contains(ext))
			{
				return true;
			}
			return false;
		}

		/// <summary>
		/// Removes spaces, always adds "p", and completes the pairs b/strong and i/em. For example,
		/// "b, i" becomes "b,i,p,strong,em". Each pair is checked in both directions, so one pass
		/// suffices.
		/// </summary>
		public static string PrepareGlobalAllowedTagList(string commaList)
		{
			string res;

			if(commaList=="") return "";

			res = commaList.Replace(" ", "");
			ArrayList result = new ArrayList(res.Split(new char[]{','}));

			if(!result.Contains("p"))
			{
				result.Add("p");
			}
			if(result.Contains("b") && !result.Contains("strong"))
			{
				result.Add("strong");
			}
			if(result.Contains("strong") && !result.Contains("b"))
			{
				result.Add("b");
			}
			if(result.Contains("i") && !result.Contains("em"))
			{
				result.Add("em");
			}
			if(result.Contains("em") && !result.Contains("i"))
			{
				result.Add("i");
			}

			res="";
			for(int i=0;i<result.Count;i++)
			{
				if(res!="")
					res+=",";
				res+=result[i];
			}
			return res;
		}

		/// <summary>
		/// Like the allowed list, but "p" is removed instead of added; ArrayList.Remove drops only
		/// its first occurrence. For example, "p,strong" becomes "strong,b".
		/// </summary>
		public static string PrepareGlobalDeniedTagList(string commaList)
		{
			string res;

			if(commaList=="") return "";

			res = commaList.Replace(" ", "");
			ArrayList result = new ArrayList(res.Split(new char[]{','}));

			if(result.Contains("p"))
			{
				result.Remove("p");
			}
			if(result.Contains("b") && !result.Contains("strong"))
			{
				result.Add("strong");
			}
			if(result.Contains("strong") && !result.Contains("b"))
			{
				result.Add("b");
			}
			if(result.Contains("i") && !result.Contains("em"))
			{
				result.Add("em");
			}
			if(result.Contains("em") && !result.Contains("i"))
			{
				result.Add("i");
			}

			res="";
			for(int i=0;i<result.Count;i++)
			{
				if(res!="")
					res+=",";
				res+=result[i];
			}
			return res;
		}

		public static string GetServerAbsolutePath(HttpContext context, string path)
		{
			try
			{
				return context.Server.MapPath(path.Trim());
			}
			catch(Exception)
			{
				// Will cover the case the path is already absolute (will help when using outside asp.net)
				return path.Trim();
			}
		}

		public static string GetClientUrl(HttpContext context, string path)
		{
			// Backslashes are normalized first, so "..\img" is handled like "../img".
			string result = path.Replace('\\', '/').Trim();

			// url listed as absolute from the virual path
			if(result.StartsWith("/") || result.ToLower().StartsWith("http"))
			{
				return result;
			}
			
			// url based on the application root
			if(result=="~")
			{
				return KtFunctions.AddSuffixToPath(context.Request.ApplicationPath, "/");
			}
			if(result.StartsWith("~/"))
			{
				result=result.Substring(2);
				return KtFunctions.AddSuffixToPath(context.Request.ApplicationPath, "/")+result;
			}
			

			// url built as relative from current directory
			string path_part = context.Request.Path;

			// trim the filename from current path
			string current = path_part.Substring(0, path_part.LastIndexOf('/'));

			// Each leading "../" removes one segment from current. With Request.Path
			// "/app/admin/page.aspx", "../img/a.gif" leaves current "/app" and result "img/a.gif".
			// Once current has no '/' left (for example "" from "/page.aspx"), the loop stops and
			// any remaining "../" is kept.
			while (result.StartsWith("../")) {
				if (current.IndexOf("/") == -1) 
				{
					break;
				}
				result = result.Substring("../".Length);
				current = current.Substring(0, current.LastIndexOf('/'));
			}

			return KtFunctions.AddSuffixToPath(current, "/") + result;
		}

		#endregion

		#region internal methods
		/// <summary>
		/// A child element with a "key" attribute becomes a string entry, with a missing "value"
		/// treated as "". Any other child becomes an ArrayList named after the element, with one
		/// Hashtable of attributes per sub-element, plus "_value" from its first child node. A
		/// later duplicate key overwrites an earlier one.
		/// </summary>
		private static Hashtable GetConfigFromFile(HttpContext context, string configFile)
		{
			Hashtable result = new Hashtable();
			XmlDocument doc = new XmlDocument();
			// With no resolver, external DTDs and entities referenced by the file are not fetched.
			doc.XmlResolver = null;
			try
			{
				string serverConfigFile = GetServerAbsolutePath(context, configFile);
				doc.Load(serverConfigFile);
			}
			catch(Exception ex)
			{
				throw new Exception("Couldn't load ktml config file: " + configFile + "\n" + ex.Message);
			}

			// Navigate the document, finding they key-value pairs in the right places.
			foreach(XmlNode node in doc.DocumentElement.ChildNodes)
			{
				if(node.NodeType==XmlNodeType.Element)
				{
					XmlElement myChild = (XmlElement)node;
					if(myChild.HasAttribute("key"))
					{
						string key = myChild.GetAttribute("key");
						string val = "";
						if(myChild.HasAttribute("value"))
						{
							val = myChild.GetAttribute("value");
						}
						result[key]=val;
					}
					else
					{
						string collectionName = myChild.Name;
						ArrayList collection = new ArrayList();
						if(myChild.HasChildNodes)
						{
							foreach(XmlNode subNode in myChild.ChildNodes)
							{
								if(subNode.NodeType==XmlNodeType.Element)
								{
									XmlElement listElement = (XmlElement)subNode;
									Hashtable tmp = new Hashtable();
									foreach(XmlAttribute listAttribute in listElement.Attributes)
									{
										tmp.Add(listAttribute.Name, listAttribute.Value);
									}
									if(listElement.HasChildNodes)
									{
										tmp.Add("_value", listElement.FirstChild.Value);
									}
									collection.Add(tmp);
								}
							}
						}
						result[collectionName]=collection;
					}
				}
			}

			return result;
		}
		#endregion
	
		#region public static methods
		/// <summary>
		/// The parsed file is cached per request under the configFile string, so later lookups in
		/// the same request skip parsing. A key present in the file wins even when its value is "".
		/// Missing or empty appSettings values give defaultValue, and an empty configFile goes
		/// straight to appSettings.
		/// </summary>
		public static string GetConfigValue(HttpContext context, string configFile, string key, string defaultValue)
		{
			if(configFile!="")
			{
				Hashtable configInfo = (Hashtable)context.Items[configFile];
				if(configInfo==null)
				{
					configInfo = GetConfigFromFile(context, configFile);
					context.Items[configFile]=configInfo;
				}
				if(configInfo.ContainsKey(key))
				{
					return (string)configInfo[key];
				}
			}

			string appSetting = ConfigurationSettings.AppSettings[key];
			if(appSetting==null) return defaultValue;
			if(appSetting=="") return defaultValue;
			return appSetting;
		}
	
		/// <summary>
		/// Uses the same per-request cache as GetConfigValue. Returns null when configFile is empty
		/// or the key is absent; there is no appSettings fallback for collections.
		/// </summary>
		public static ArrayList GetConfigArray(HttpContext context, string configFile, string key)
		{
			if(configFile!="")
			{
				Hashtable configInfo = (Hashtable)context.Items[configFile];
				if(configInfo==null)
				{
					configInfo = GetConfigFromFile(context, configFile);
					context.Items[configFile]=configInfo;
				}
				if(configInfo.ContainsKey(key))
				{
					return (ArrayList) configInfo[key];
				}
			}
			
			return null;
		}
	
		public static void CheckFolder(string foldername)
		{
			if(!Directory.Exists(foldername))
			{
				KtFolder objFolder= new KtFolder();
				objFolder.Create(foldername);
			}
		}

		/// <summary>
		/// Passing an empty allowed list makes StripTags remove every tag from the message.
		/// </summary>
		public static string PrepareErrorMsg(string errorMsg)
		{
			return StripTags(errorMsg, "");
		}
		
		public static string EscapeAttribute(string input)
		{
			string ret = input;

			// "&" is replaced first so entities created by the later replacements are not escaped
			// again: "a<b" gives "a&lt;b", not "a&amp;lt;b".
			ret = ret.Replace("&", "&amp;");
			ret = ret.Replace("\"", "&quot;");
			ret = ret.Replace("<", "&lt;");
			ret = ret.Replace(">", "&gt;");

			return ret;
		}

		/// <summary>
		/// Appends obj's text and a separator line to a fixed debug file through KtFile's "append"
		/// mode.
		/// </summary>
		public static void Debug(object obj)
		{
			string str = obj.ToString();
			str += "\n---------------\n";
			KtFile objFile = new KtFile();
			objFile.Write(@"C:\KTML_Debug\debug.txt", "append", str);
		}
		#endregion
	}
}
