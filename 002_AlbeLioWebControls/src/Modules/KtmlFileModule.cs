/*
 * Handles the editor's file requests against an upload root chosen per submode. SetContext must
 * run first: it reads the submode from the form or the query string, picks that submode's settings
 * from the property tables in the request items, and records its UploadFolder and the config file
 * path. upload() takes the posted file and resolves the requested subfolder under that root. It
 * then builds the allowed extension list and size limit and hands the work to KtFileUpload,
 * returning a forward-slash relative path or a KtmlError. delete() removes a named file under the
 * same root and then its thumbnails; errors are both stored with SetError and returned.
 */
using System;
using System.Collections;
using System.Web;

using AlbeLio.Common;
using AlbeLio.Common.Lib;

namespace AlbeLio.WebControls.Modules
{
    internal class KtmlFileModule: KtmlGenericModule
    {
        /// <summary>
        /// Path of the configuration file from the request properties; it is passed on when
        /// thumbnails are deleted.
        /// </summary>
        private string configFile = "";
        /// <summary>
        /// Upload root of the active submode; every client path is appended to it before
        /// normalizing.
        /// </summary>
        private string folderName;
        private string submode;

        public KtmlFileModule(): base()
        {
            this.ModuleID = "FILE";
        }

        public override void SetContext(HttpContext context)
        {
            base.SetContext(context);

            // The form value wins over the query string; the submode is lowercased because it is
            // used as a key into the properties table, so "Media" selects props["media"].
            if (context.Request.Form["submode"] != null) 
            {
                this.submode = context.Request.Form["submode"].ToLower();
            }
            else
            {
                this.submode = context.Request.QueryString["submode"].ToLower();
            }

            // The request items must already hold a "ktml4_props" table with "properties" and
            // "configfile" entries; the nested lookups cast without checks.
            Hashtable allProps = (Hashtable) context.Items["ktml4_props"];
            Hashtable props = (Hashtable) allProps["properties"];
            Hashtable modeProps = (Hashtable) props[this.submode];

            this.configFile = (string) allProps["configfile"];

            folderName = (string) modeProps["UploadFolder"];
            KtmlFunctions.CheckFolder(folderName);
        }

        public object upload()
        {            
            string paramName = "Filedata";
            
            // Looks for the posted file under "Filedata" first and then "filedata"; a field with
            // an empty file name counts as missing, and the error names the lowercase field.
            if (context.Request.Files[paramName] == null || 
                context.Request.Files[paramName].FileName == "") 
            {
                paramName = "filedata";
                if (context.Request.Files[paramName] == null ||
                    context.Request.Files[paramName].FileName == "") 
                {
                    KtmlError error = new KtmlError("KTML_ARGUMENT_NOT_SET", new string[] {this.ModuleID, paramName});
                    this.SetError(error);
                    return error;                    
                }
            } 

            // The target folder may come from the form or the query string, form first.
            string requestFolder = null;
            if (context.Request.Form["folder"] != null) 
            {
                requestFolder = context.Request.Form["folder"];
            } 
            else if (context.Request.QueryString["folder"] != null) 
            {
                requestFolder = context.Request.QueryString["folder"];
            }

            if (!IsArgumentSet(requestFolder, "folder")) 
            {
                return GetError();
            }

            if (!IsArgumentValidFolderName(requestFolder, "folder"))
            {
                return GetError();
            }

            // The client folder is made into a directory path and joined to the upload root, then
            // normalized into the absolute target folder.
            string workingFolder = KtFunctions.AddSuffixToPath(requestFolder);
            
            string targetFolder = KtFunctions.NormalizeAbsolutePath(folderName + workingFolder);
		
            // Any directory part of the client-sent name is dropped before special characters are
            // replaced.
            string uploadName = System.IO.Path.GetFileName(context.Request.Files[paramName].FileName);
            uploadName = KtFunctions.ReplaceSpecialChars(uploadName, "file");
            
            Hashtable allProps = (Hashtable) context.Items["ktml4_props"];
            Hashtable props = (Hashtable) allProps["properties"];

            Hashtable fileProps = (Hashtable) props["filebrowser"];
            int maxFileSize = 0;
            try
            {
                // The size limit always comes from the filebrowser settings, not from the submode;
                // a non-numeric value fails the upload, while a missing one converts to 0.
                maxFileSize = Convert.ToInt32((string)fileProps["MaxFileSize"]);
            }
            catch (Exception e) 
            {
                KtmlError error = new KtmlError("KTML_ARGUMENT_INVALID", new string[] {this.ModuleID, "MaxFileSize"});
                SetError(error);
                return error;
            }                
            
            Hashtable modeProps = (Hashtable) props[this.submode];
            ArrayList allowedExtList = (ArrayList) modeProps["AllowedFileTypes"];
            
            // special case: embed image & media file
            if (props.ContainsKey("media")) 
            {
                // When media and file modes share an UploadFolder, the allowed list becomes the
                // media types followed by the file types, whatever the submode: media [jpg] and
                // file [pdf] give [jpg, pdf]. Otherwise the submode's own list is used.
                Hashtable mediaMode = (Hashtable) props["media"];
                if (mediaMode.ContainsKey("AllowedFileTypes"))
                {
                    Hashtable fileMode = (Hashtable) props["file"];
                    string fileUploadFolder = (string) fileMode["UploadFolder"];
                    string mediaUploadFolder = (string) mediaMode["UploadFolder"];
                    if (fileUploadFolder == mediaUploadFolder) 
                    {
                        ArrayList mediaExtList = (ArrayList) mediaMode["AllowedFileTypes"];
                        ArrayList fileExtList = (ArrayList) fileMode["AllowedFileTypes"];
                        
                        allowedExtList = new ArrayList();
                        allowedExtList.AddRange(mediaExtList);
                        allowedExtList.AddRange(fileExtList);                        
                    }
                }
            }
            
            
            string[] allowedExtensions = new string[allowedExtList.Count];
            allowedExtList.CopyTo(allowedExtensions, 0);
            
    		// The upload is required, has auto-rename on and accepts sizes from 0 to maxFileSize;
    		// the name UploadFile returns is the one reported back, not uploadName.
    		KtFileUpload upload = new KtFileUpload();
            upload.SetContext(ref context);
    		upload.SetFileInfo(paramName);
    		upload.SetFolder(targetFolder);
    		upload.SetRequired(true);
    		upload.SetAllowedExtensions(allowedExtensions);
    		upload.SetAutoRename(true);
    		upload.SetMinSize(0);
            upload.SetMaxSize(maxFileSize);
    		string result = upload.UploadFile(uploadName, "");
    		
            if (upload.HasError())
    		{
    			string[] err = upload.GetError();
    			// err[1] holds the message text from the uploader's error array.
    			KtmlError error = new KtmlError("KTML_FILEUPLOAD_ERROR", new string[] {uploadName, err[1]});
    		    this.SetError(error);
    			return error;
    		}
            
            // The reply is the relative folder plus the stored name, with backslashes turned into
            // slashes so the client gets a URL-style path.
            string response = workingFolder + result;
            response = response.Replace("\\", "/");
            return response;
        }

		public object delete()
		{
            // The filename goes through the same folder-name validation as folders before it is
            // joined to the root.
            if (!IsArgumentSet(context.Request.Form["filename"], "filename")) 
            {
                return GetError();
            }
            
            if (!IsArgumentValidFolderName(context.Request.Form["filename"], "filename"))
            {
                return GetError();
            }
            
			string	fileName = KtFunctions.
                          NormalizeAbsoluteFilePath(folderName + 
                          context.Request.Form["filename"]);
			
            KtFile file	= new KtFile();
			file.Delete(fileName);
			
            if (file.HasError())
			{
				string[] err = file.GetError();
				KtmlError error = new KtmlError("KTML_FILE_ERROR", new string[] {err[1]});
                SetError(error);
				return error;
			}

            // Thumbnails are cleared only after the file itself was deleted without error; the
            // path is split so DeleteThumbnails gets the folder and the bare name.
            string folderPath = System.IO.Path.GetDirectoryName(fileName);
            string fileNameOnly = System.IO.Path.GetFileName(fileName);
            KtmlFunctions.DeleteThumbnails(context, this.configFile, folderPath, fileNameOnly);
            
            // Echoes the filename as the client sent it, not the normalized absolute path.
            return context.Request.Form["filename"];
		}
    }
}	
