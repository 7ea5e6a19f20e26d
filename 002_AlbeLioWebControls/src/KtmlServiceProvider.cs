/*
 * Handles one editor service request from start to end. Execute runs the security checks, creates
 * the requested module by name, invokes the requested method on it by reflection, and serializes
 * the result or an error hash to script text. The error field is shared: the checks and the module
 * run set it, and Execute reads it between steps. With RawRequest the text is wrapped in an HTML
 * textarea page; with savetosession "true" each result is also appended to the editor's session
 * status list.
 */
namespace AlbeLio.WebControls
{
	using System;
	using System.Collections;
	using System.Reflection;
	using System.Web;

	using AlbeLio.Common;
	using AlbeLio.Common.Lib;
	using AlbeLio.WebControls.Modules;

	/// <summary>
	/// Summary description for KtmlService.
	/// </summary>
	public class KtmlServiceProvider
    {
		private KtmlError error;
		private HttpContext context;
		/// <summary>
		/// Charset written into the HTML wrapper; stays empty unless one of four module and method
		/// pairs reports an encoding.
		/// </summary>
		private string outEncoding = "";

		public KtmlServiceProvider(HttpContext context)
		{
			this.context = context;
			this.error = null;

			// Resources are looked up three folders above the folder of the page handling the
			// request.
			KtResources.SetPathToResources(context.Server.MapPath("../../../resources") + @"\");
		}

		public string Execute()
		{
			if (context.Request.QueryString["module"] != null && context.Request.QueryString["method"] != null)
			{
				if (context.Request.QueryString["module"] == "file" && context.Request.QueryString["method"] == "upload")
				{
					// A file upload that posts no files returns an empty string before any check
					// or module runs.
					if (context.Request.Files.Count == 0)
					{
						return "";
					}
				}
			}

			bool status = true;
			CheckSecurity();
			KtmlError error = GetError();
			object content = null;
			if (error == null)
			{
				content = ExecuteModule();
			} 
			else
			{
				status = false;
			}

			// Read again because ExecuteModule may have recorded an error after the security
			// checks passed.
			error = GetError();
			bool wasError = false;
			if (error != null)
			{
				Hashtable content2 = new Hashtable();
				Hashtable errorHash = new Hashtable();
				errorHash.Add("code", error.ErrorCode);
				errorHash.Add("message", KtmlFunctions.PrepareErrorMsg(error.ErrorMessage));
				content2.Add("error", errorHash);

				wasError = true;
				content = content2;
			}

			// status is false only when security failed; a module error still gets here, so its
			// error hash is what gets saved to the session.
			if (status)
			{
				if (context.Request.QueryString["savetosession"] != null)
				{
					if (context.Request.QueryString["savetosession"] == "true")
					{
						Hashtable hash = (Hashtable) context.Items["ktml4_props"];
						string id = (string) hash["id"];
						// The id saved by SetGlobalKtmlForId leads back to the session entry,
						// whose status list grows by one item per saved result.
						Hashtable allIds = (Hashtable) context.Session["ktml4"];
						Hashtable curProp = (Hashtable) allIds[id];
						if (!curProp.ContainsKey("status"))
						{
							curProp["status"] = new ArrayList();
						}
						ArrayList allStatus = (ArrayList) curProp["status"];
						allStatus.Add(content);
						curProp["status"] = allStatus;
						allIds[id] = curProp;
						context.Session["ktml4"] = allIds;
					}
				}
			}

			string javascript = SerializeJs(content);

			string rawRequest = null;
			if (context.Request.Form["RawRequest"] != null)
			{
				rawRequest = context.Request.Form["RawRequest"];
			}
			else if (context.Request.QueryString["RawRequest"] != null)
			{
				rawRequest = context.Request.QueryString["RawRequest"];
			}

			if (rawRequest == null)
			{
				return javascript;
			}
			else
			{
				string content2;
				string idAttr = "";
				if (wasError)
				{
					content2 = SerializeJs(content);
					idAttr = " id=\"error\"";					
				}
				else
				{
					// Successful content is used directly and cast to string, so module methods
					// called with RawRequest have to return a string or null.
					content2 = (string) content;
				}

				if (content2 != null)
				{
					// Ampersands and angle brackets are escaped, so the textarea holds the payload
					// unchanged and it cannot close the textarea.
					content2 = EscapeValue(content2);
				}

				string html = "<!--DOCTYPE html PUBLIC \"-//W3C//DTD XHTML 1.0 Transitional//EN\" \"http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd\"-->\n<html>\n<head>\n<meta http-equiv=\"Content-Type\" content=\"text/html; charset=" + outEncoding + "\">\n</head>\n<body>\n\t<textarea" + idAttr + ">" + content2 + "</textarea>\n</body>\n</html>";

				return html;
			}
		}

		/// <summary>
		/// The three checks run in this fixed order because CheckPlugin and CheckEntryData read the
		/// settings that SetGlobalKtmlForId stores in Items. Form values are preferred over query
		/// values; the module is lower-cased, the method is left as sent.
		/// </summary>
		private KtmlError CheckSecurity()
		{
			KtmlError res;

			KtmlSecurity security = new KtmlSecurity(context);
			
			string id = null;
			if (context.Request.Form["id"] != null)
			{
				id = context.Request.Form["id"].ToString();
			}
			else if (context.Request.QueryString["id"] != null)
			{
				id = context.Request.QueryString["id"].ToString();
			}
			res = security.SetGlobalKtmlForId(id);
			if (res != null)
			{
				SetError(res);
				return res;
			}
			
			string module = null;
			if (context.Request.Form["module"] != null)
			{
				module = context.Request.Form["module"].ToLower();
			}
			else if (context.Request.QueryString["module"] != null)
			{
				module = context.Request.QueryString["module"].ToLower();
			}

			string method = null;
			if (context.Request.Form["method"] != null)
			{
				method = context.Request.Form["method"];
			}
			else if (context.Request.QueryString["method"] != null)
			{
				method = context.Request.QueryString["method"];
			}

			res = security.CheckPlugin(module,method);
			if (res != null)
			{
				SetError(res);
				return res;
			}

			res = security.CheckEntryData();
			if (res != null)
			{
				SetError(res);
				return res;
			}

			return null;
		}

		private object ExecuteModule()
		{
			KtmlError curError;
			KtmlGenericModule module = null;

			string moduleName = null;
			if (context.Request.Form["module"] != null)
			{
				moduleName = context.Request.Form["module"].ToLower();
			}
			else if (context.Request.QueryString["module"] != null)
			{
				moduleName = context.Request.QueryString["module"].ToLower();
			}
			if (moduleName == null || moduleName == "")
			{
				curError = new KtmlError ("KTML_SP_NO_MODULE", null);
				SetError (curError);
				return null;
			}

			try
			{
				// Any exception from the factory, whatever its cause, is reported as a missing
				// module file.
				module = (KtmlGenericModule) KtmlModuleFactory.Create(context, moduleName.ToLower());
			} 
			catch(Exception)
			{
				curError = new KtmlError ("KTML_SP_NO_MODULE_FILE", new string[]{moduleName});
				SetError (curError);
				return null;
			}
			module.SetContext(context);

			string methodName = null;
			if (context.Request.Form["method"] != null)
			{
				methodName = context.Request.Form["method"];
			}
			else if (context.Request.QueryString["method"] != null)
			{
				methodName = context.Request.QueryString["method"];
			}
			if (methodName == null || methodName == "")
			{
				curError = new KtmlError ("KTML_SP_NO_METHOD", null);
				SetError (curError);
				return null;
			}

			Type moduleType = module.GetType();
			// The method name must match a public method exactly, including case; it is then
			// invoked with no arguments.
			MethodInfo mi = moduleType.GetMethod(methodName);
			if (mi == null)
			{
				curError = new KtmlError ("KTML_SP_NO_METHOD_IN_MODULE", new string[]{methodName, module.GetType().ToString(), moduleName});
				SetError (curError);
				return null;
			}

			object content;
			try 
			{
				content = moduleType.InvokeMember(methodName, BindingFlags.InvokeMethod, null, module, null);
			} 
			catch(Exception e) 
			{
				// Security exceptions are recognised by searching the exception text, so a wrapped
				// inner SecurityException is also caught; any other failure reports its full text
				// through the "%s" code.
				if (e.ToString().IndexOf("System.Security.SecurityException") != -1)
				{
                    curError = new KtmlError ("NET_KTML_SECURITY_EXCEPTION", new string[]{});				
				}
				else
				{
					curError = new KtmlError ("%s", new string[]{e.ToString()});				
				}
					
				SetError (curError);
				return null;
			}

			// Only these four pairs ask the module for an output encoding; if that call throws,
			// outEncoding keeps its previous value.
			if ((moduleName == "xhtml" && methodName == "xhtml") ||
				(moduleName == "spellcheck" && methodName == "spellcheck") || 
                (moduleName == "templates" && methodName == "read") ||
                (moduleName == "folder" && methodName == "read"))
			{
				try 
				{
					outEncoding = (string) moduleType.InvokeMember("GetOutputEncoding", BindingFlags.InvokeMethod, null, module, null);
				} 
				catch(Exception) 
				{
                }
			}
			
			// A module can report failure through SetError without throwing; such an error
			// replaces the returned content.
			curError = module.GetError();
			if (curError != null)
			{
				SetError(curError);
				return null;
			}
            return content;
        }

		private string SerializeJs(object ht)
		{
			return KtmlFunctions.SerializeObjectToScript(ht);
		}
		
		/// <summary>
		/// "&amp;" is replaced first so the entities made by the later replacements are not escaped
		/// again: "&lt;" becomes "&amp;lt;", not "&amp;amp;lt;".
		/// </summary>
		private string EscapeValue(string val)
		{
			string res = val;
			res = res.Replace("&","&amp;");
			res = res.Replace("<","&lt;");
			res = res.Replace(">","&gt;");
			
			return res;
		}

		private void SetError(KtmlError error)
		{
			this.error = error;
		}

		private KtmlError GetError()
		{
			return error;
		}
	}
}
