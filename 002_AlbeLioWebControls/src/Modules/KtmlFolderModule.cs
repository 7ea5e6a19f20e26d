/*
 * Serves the editor's folder browser: creating and deleting subfolders and listing files or
 * folders under the upload root of the current submode. SetContext reads the submode from the
 * form, loads that submode's UploadFolder and the config file path from the "ktml4_props" request
 * item, and must run before any action. read() validates its form arguments, reads the folder
 * through KtFolder and passes the entries to filter_folders or filter_files. Those two drop names
 * that fail the special-character check and annotate the entry tables with counts, thumbnails and
 * image sizes. GetFileType classifies names by extension using lists cached on first use, and
 * outEncoding keeps the encoding of the last read for GetOutputEncoding.
 */
using System;
using System.Collections;
using System.IO;
using System.Web;

using AlbeLio.Common;
using AlbeLio.Common.Lib;

namespace AlbeLio.WebControls.Modules
{
    internal class KtmlFolderModule: KtmlGenericModule
    {
        private string folderName;
        private string submode;
        /// <summary>
        /// Filled from the properties on the first GetFileType call and reused afterwards;
        /// AllowedMediaTypes falls back to an empty list when no media mode exists.
        /// </summary>
        private ArrayList AllowedFileTypes = null;
        private ArrayList AllowedMediaTypes = null;
        /// <summary>
        /// Filled from the filebrowser settings on the first filter_folders call.
        /// </summary>
        private ArrayList RejectedFolders = null;
        /// <summary>
        /// Encoding argument of the last read() call, exposed through GetOutputEncoding.
        /// </summary>
        private string outEncoding = "";
        private string configFile = "";

        public KtmlFolderModule() : base()
        {
            this.ModuleID = "FOLDER";
        }

        public override void SetContext(HttpContext context)
        {
            // Unlike the file module, the submode is read only from the form; lowercasing makes it
            // match the property keys.
            this.submode = context.Request.Form["submode"].ToLower();

            Hashtable allProps = (Hashtable) context.Items["ktml4_props"];
            Hashtable props = (Hashtable) allProps["properties"];
            Hashtable modeProps = (Hashtable) props[this.submode];

            this.configFile = (string) allProps["configfile"];

            this.folderName = (string) modeProps["UploadFolder"];
            KtmlFunctions.CheckFolder(folderName);
            // The lookups above use the parameter directly; the base call comes after them.
            base.SetContext(context);
        }
        
        public object delete()
        {
            if (!IsArgumentSet(context.Request.Form["folder"], "folder")) 
            {
                return GetError();
            }
            
            if (!IsArgumentValidFolderName(context.Request.Form["folder"], "folder"))
            {
                return GetError();
            }
            
            // The folder argument is trimmed before joining, so surrounding whitespace does not
            // change the target.
            string folderToDelete = KtFunctions.NormalizeAbsolutePath(folderName + 
                context.Request.Form["folder"].Trim());
			
            // A request that normalizes back to the upload root, compared case-insensitively, is
            // refused, so the root itself is never deleted here.
            if (folderToDelete.ToLower() == folderName.ToLower())
			{
                KtmlError error = new KtmlError("KTML_ARGUMENT_INVALID", new string[] {this.ModuleID, "folder"});
                this.SetError(error);
				return error;
			}
			
            KtFolder ktFolder = new KtFolder();
			ktFolder.Delete(folderToDelete);
			
            if (ktFolder.HasError())
			{
				string[] err	= ktFolder.GetError();
				KtmlError error = new KtmlError("KTML_FOLDER_ERROR", new string[] {err[1]});
                SetError(error);
				return error;
			}

			// Returns the deleted path relative to the root with forward slashes; this assumes the
			// normalized path still begins with folderName.
			return folderToDelete.Substring(folderName.Length).Replace("\\", "/");
        }
        
        public object create()
        {
            if (!IsArgumentSet(context.Request.Form["folder"], "folder")) 
            {
                return GetError();
            }            

            if (!IsArgumentValidFolderName(context.Request.Form["folder"], "folder"))
            {
                return GetError();
            }
			
            string folderToCreate = 
                KtFunctions.NormalizeAbsolutePath(folderName + 
                context.Request.Form["folder"].Trim());
			
            // Same root guard as delete(): the upload root itself cannot be created as a
            // subfolder.
            if (folderToCreate.ToLower() == folderName.ToLower())
			{
                KtmlError error = new KtmlError("KTML_ARGUMENT_INVALID", new string[] {this.ModuleID, "folder"});
                this.SetError(error);
				return error;
			}
			// An existing folder is reported with its own message rather than handed to
			// KtFolder.Create.
			if (System.IO.Directory.Exists(folderToCreate))
			{
                KtmlError error = new KtmlError("KTML_FOLDER_ERROR", new string[] {"Folder already exists."});
                SetError(error);
				return error;
			}
			
            KtFolder ktFolder = new KtFolder();
			ktFolder.Create(folderToCreate);
			
            if (ktFolder.HasError())
			{
				string[] err = ktFolder.GetError();
				KtmlError error = new KtmlError("KTML_FOLDER_ERROR", new string[] {err[1]});
                this.SetError(error);
				return error;
			}
            
			return folderToCreate.Substring(folderName.Length).Replace("\\", "/");
        }
        
        public object read()
        {
            
            Hashtable allProps	= (Hashtable) context.Items["ktml4_props"];
            
            if (!IsArgumentSet(context.Request.Form["folder"], "folder")) {
                return GetError();
            }
            
            if (!IsArgumentValidFolderName(context.Request.Form["folder"], "folder"))
            {
                return GetError();
            }
            
            string requestFolder = context.Request.Form["folder"];
            // The requested folder is appended to the root, given a trailing separator and
            // normalized; relativeFolder is the part after the root, which filter_files uses to
            // rebuild paths.
            string workingFolder = KtFunctions.NormalizeAbsolutePath(
                KtFunctions.AddSuffixToPath(this.folderName+requestFolder));
            string relativeFolder = workingFolder.Substring(folderName.Length);
            
            if (!IsArgumentSet(context.Request.Form["what"], "what")) 
            {
                return GetError();
            }
            
			string what	= context.Request.Form["what"].ToLower();
			
            // Only "files" or "folders" are accepted, in any letter case.
            if (what != "files" && what != "folders") 
			{
                KtmlError error = new KtmlError("KTML_ARGUMENT_INVALID", 
                                                new string[] {this.ModuleID, "what"});
                this.SetError(error);
                return error;
			}
			
            KtFolder ktFolder	= new KtFolder();
			// The whole folder is read before the filter and encoding arguments are checked, so
			// read errors are reported first.
			Hashtable folder	= ktFolder.Read(workingFolder, true);
			
            if (ktFolder.HasError())
			{
				string[] err = ktFolder.GetError();
				KtmlError error = new KtmlError("KTML_FOLDER_READ_ERROR", new string[] {err[1]});
                this.SetError(error);
				return error;
			}
			
            if (!IsArgumentSet(context.Request.Form["filter"], "filter")) 
            {
                return GetError();
            }
            
			string filter = context.Request.Form["filter"].ToLower();
			// Only the documents and images categories may be requested here, though the helpers
			// also understand "all".
			if (filter != "documents" && filter != "images") 
			{
                KtmlError error = new KtmlError("KTML_ARGUMENT_INVALID", new string[] {this.ModuleID, "filter"});
                this.SetError(error);
				return error;
			}
			
			// validate encoding arg
            if (!IsArgumentSet(context.Request.Form["encoding"], "encoding")) 
            {
                return GetError();
            }
			// Only the presence of the encoding is checked; the raw value is stored.
			this.outEncoding = context.Request.Form["encoding"];
            
            Hashtable props = (Hashtable) allProps["properties"];
            // Starts empty and gets both categories only when media and file modes share an
            // UploadFolder; the submode then adds its own category. With separate folders, submode
            // media allows only images, so filter=documents is rejected; with a shared folder
            // either filter passes. Other submodes skip this check.
            ArrayList allowedCategories = new ArrayList();
            if (props.ContainsKey("media")) 
            {
                Hashtable mediaMode = (Hashtable) props["media"];
                if (mediaMode.ContainsKey("AllowedFileTypes"))
                {
                    Hashtable fileMode = (Hashtable) props["file"];
                    string fileUploadFolder = (string) fileMode["UploadFolder"];
                    string mediaUploadFolder = (string) mediaMode["UploadFolder"];
                    if (fileUploadFolder == mediaUploadFolder) 
                    {
                        allowedCategories = new ArrayList(new string[] {"documents", "images"});
                    }
                }
            }
            
            if (this.submode == "media")
            {
                allowedCategories.Add("images");
                if (!allowedCategories.Contains(filter))
                {
                    KtmlError error = new KtmlError("KTML_ARGUMENT_INVALID", new string[] {this.ModuleID, "filter"});
                    this.SetError(error);
                    return error;
                }
            }
            
            if (this.submode == "file")
            {
                allowedCategories.Add("documents");
                if (!allowedCategories.Contains(filter))
                {
                    KtmlError error = new KtmlError("KTML_ARGUMENT_INVALID", new string[] {this.ModuleID, "filter"});
                    this.SetError(error);
                    return error;
                }
            }
			
            object response = null;
			// Folders are filtered from the absolute working folder, files from the relative one.
			if (what == "folders") 
			{
				response = this.filter_folders(workingFolder, (Hashtable) folder["folders"], filter);
			} 
			else 
			{
				response = this.filter_files(relativeFolder, (Hashtable) folder["files"], filter);
			}

			return response;
        }
        
        /// <summary>
        /// Returns the entries of folders that pass the name checks, each without its path and
        /// size. With a non-null filter it also reads every subfolder and records subfolders,
        /// allfiles and filteredfiles counts; the recursive call passes null, so counts reach only
        /// direct children.
        /// </summary>
        private ArrayList filter_folders(string workingFolder, Hashtable folders, string filter) 
        {
            if (this.RejectedFolders == null)
            {
                Hashtable allProps = (Hashtable) context.Items["ktml4_props"];
                Hashtable props = (Hashtable) allProps["properties"];
                Hashtable fileProps = (Hashtable) props["filebrowser"];
                this.RejectedFolders = (ArrayList) fileProps["RejectedFolders"];
            }
            
            // Non-empty rejected names are each escaped with PregQuote and joined by "|", so [tmp,
            // "", old] gives an alternation of two quoted names.
            string rejectedFoldersPattern = "";
            for(int i = 0; i < this.RejectedFolders.Count; i++)
            {
                if ((string) this.RejectedFolders[i] != "")
                {
                    if (rejectedFoldersPattern != "") 
                    {
                        rejectedFoldersPattern += "|";
                    }
                    rejectedFoldersPattern += KtFunctions.PregQuote((string) this.RejectedFolders[i]);
                }
            }
            
            ArrayList response = new ArrayList();
            foreach(string key in folders.Keys)
            {
                // The entry tables are changed in place, so the caller's folder table loses path
                // and size too.
                Hashtable details = (Hashtable) folders[key];
                if (details.Contains("path")) 
                {
                    details.Remove("path");
                }
                if (details.Contains("size"))
                {
                    details.Remove("size");
                }
                
                // A folder is listed only if ReplaceSpecialChars leaves its name unchanged and the
                // name doesn't match the rejected pattern.
                if ((string) details["name"] == KtFunctions.ReplaceSpecialChars((string) details["name"], "folder") && 
                    !KtFunctions.PregTest(rejectedFoldersPattern, (string) details["name"]))
                {
                    if (filter != null) 
                    {
                        KtFolder subfolder = new KtFolder();
                        Hashtable subFolderInfo = subfolder.Read(workingFolder + 
                                                                 (string) details["name"], true);
                        // An unreadable subfolder reports 0 subfolders and gets no file counts.
                        if (subfolder.HasError())
                        {
                            details["subfolders"] = 0;
                        }
                        else {
                            ArrayList filteredSubfolders = 
                                this.filter_folders(workingFolder + (string) details["name"],
                                (Hashtable) subFolderInfo["folders"], 
                                null);
                            details["subfolders"] = filteredSubfolders.Count;
                            
                            // The file counts use the client's folder argument plus the subfolder
                            // name; allfiles counts every file passing the name check,
                            // filteredfiles only those in the requested category.
                            ArrayList allFiles = this.filter_files_readonly(
                                                  KtFunctions.AddSuffixToPath(context.Request.Form["folder"]) + 
                                                  (string) details["name"],
                                                  (Hashtable) subFolderInfo["files"], 
                                                  "all");
                            details["allfiles"] = allFiles.Count;
                            
                            ArrayList filteredFiles = this.filter_files_readonly(
                                                  KtFunctions.AddSuffixToPath(context.Request.Form["folder"]) + 
                                                  (string) details["name"],
                                                  (Hashtable) subFolderInfo["files"], 
                                                  filter);
                            details["filteredfiles"] = filteredFiles.Count;
                        }
                    }
                    response.Add(details);
                }
            }
            
            return response;    
        }
        
        /// <summary>
        /// Same name check and classification as filter_files but with no thumbnail or size work
        /// and no changes to the entry tables; it exists for counting, and filter "all" keeps every
        /// classified file, unknown types included.
        /// </summary>
        private ArrayList filter_files_readonly(string requestFolder, Hashtable files, string filter)
        {
            ArrayList response = new ArrayList();
            
            foreach(string key in files.Keys)
            {
                Hashtable details	= (Hashtable) files[key];
                if ((string) details["name"] == KtFunctions.ReplaceSpecialChars((string) details["name"], "file")) 
                {
                    string extension = this.GetFileType((string) details["name"]);
                    // Media files are relabelled images only when the images filter is active and
                    // IsImage accepts the name; a media extension that IsImage rejects stays media
                    // and matches neither filter.
                    if (extension == "media" && filter == "images" &&
                        KtmlFunctions.IsImage((string)details["name"]))
                    {
                        extension = "images";
                    } 
                    if (extension != "undo") 
                    {
                        if (filter == "all" || filter == extension) 
                        {
                            response.Add(details);
                        }
                    }
                }
            }
            
            return response;
        }
        
        private ArrayList filter_files(string requestFolder, Hashtable files, string filter)
        {
            // Rebuilds the absolute target from the relative folder; thumbnails live in a
            // subfolder named by the KTML4_THUMBNAIL_FOLDER setting, or its KtmlConfig default,
            // with a trailing slash.
            string workingFolder = KtFunctions.AddSuffixToPath(requestFolder).Replace("\\", "/");
            string targetFolder = KtFunctions.NormalizeAbsolutePath(folderName + workingFolder);
            
            string configThumbFolder = KtFunctions.AddSuffixToPath(KtmlFunctions.GetConfigValue(context, this.configFile, "KTML4_THUMBNAIL_FOLDER", KtmlConfig.KTML4_THUMBNAIL_FOLDER), "/");
            
            string thumbFolder = targetFolder + configThumbFolder;
            
            KtFile ktFile = new KtFile();
            ktFile.SetEncoding(this.outEncoding);
            
            ArrayList response	= new ArrayList();
            foreach(string key in files.Keys)
            {
                Hashtable details = (Hashtable) files[key];
                if (details.Contains("path"))
                {
                    details.Remove("path");
                }
                
                if ((string) details["name"] == KtFunctions.ReplaceSpecialChars((string) details["name"], "folder")) 
                {
                    string extension = GetFileType((string) details["name"]);
                    string fileName = targetFolder + (string) details["name"];
                    string extPart = Path.GetExtension(Path.GetFileName(fileName));
                    string namePart = Path.GetFileNameWithoutExtension(Path.GetFileName(fileName));

                    if (extension == "media" && filter == "images" && 
                        KtmlFunctions.IsImage((string)details["name"]))
                    {
                        extension = "images";
                    }
                        
                    if (extension != "undo")
                    {    
                        // Image entries get a thumbnail reference and, when known, their
                        // dimensions.
                        if (KtmlFunctions.IsImage((string) details["name"]))
                        {
                            // Config values override the KtmlConfig defaults; an empty or
                            // non-numeric value makes Convert throw, and the default stays.
                            int thumbnailWidth = KtmlConfig.KTML4_THUMBNAIL_WIDTH;
                            try 
                            {
                                thumbnailWidth = Convert.ToInt32(
                                    KtmlFunctions.GetConfigValue(context, this.configFile, "KTML4_THUMBNAIL_WIDTH", 
                                    ""));
                            }
                            catch(Exception e) {}
                            
                            int thumbnailHeight = KtmlConfig.KTML4_THUMBNAIL_HEIGHT;
                            try 
                            {
                                thumbnailHeight = Convert.ToInt32(
                                    KtmlFunctions.GetConfigValue(context, this.configFile, "KTML4_THUMBNAIL_HEIGHT", 
                                    ""));
                            }
                            catch(Exception e) {}
                            
                            // The thumbnail name is the base name, an underscore, width x height
                            // and the original extension: photo.jpg with 100 and 80 gives
                            // photo_100x80.jpg.
                            string miniFileName = namePart+"_"+thumbnailWidth+"x"+
                                                        thumbnailHeight+extPart;
                                                            
                            Hashtable fileInf = KtmlFunctions.GetImageInfoRead(context, this.configFile, targetFolder, (string)details["name"]);
                            
                            // A dateLastModified of "-1" from GetImageInfoRead gives notexist
                            // without looking on disk. Otherwise the file's presence in
                            // thumbFolder decides between notexist and a path built from
                            // workingFolder and the thumbnail subfolder.
                            if ((string)fileInf["dateLastModified"] == "-1")
                            {
                                details["thumbnail"] = "notexist";
                            }
                            else
                            {                            
                                if (!File.Exists(thumbFolder+miniFileName)) 
                                {
                                    details["thumbnail"] = "notexist";
                                }
                                else 
                                {
                                    details["thumbnail"] = workingFolder + configThumbFolder + miniFileName;
                                }
                            }
                                
                            // A width of "-1" leaves both dimensions off the entry.
                            if ((string)fileInf["width"] != "-1")
                            {
                                details["width"]  = fileInf["width"];
                                details["height"] = fileInf["height"];
                            }
                        }
                        // With documents or images only the matching category is returned, so
                        // unknown types drop out; "all" keeps everything.
                        if (filter == "all" || filter == extension) 
                        {
                            response.Add(details);
                        }
                    }
                    else
                    {
                        // remove the undo files
                        DateTime creationDate;
                        try
                        {
                            creationDate = File.GetCreationTime(fileName);
                            DateTime currDate = DateTime.Now;
                            if ( (creationDate.AddMinutes(10) < currDate) )
                            {
                                File.Delete(fileName);
                            }
                        }
                        catch (Exception e)
                        {
                        }
                    }
                }
            }
            
            return response;
        }
        
        /// <summary>
        /// Returns media, documents or unknown from the lowercased extension without its dot, so
        /// Photo.JPG tests "jpg" and a name without an extension tests the empty string. Media
        /// types are checked first, so an extension in both lists counts as media.
        /// </summary>
        private string GetFileType(string fileName)
        {
            string fileExtension = Path.GetExtension( fileName ).ToLower();
            if (fileExtension != "") 
            {
                fileExtension = fileExtension.Remove(0, 1);
            }
            
            // Both lists are loaded together on first use and kept for the module's lifetime.
            if (this.AllowedFileTypes == null) 
            {
                Hashtable allProps = (Hashtable) context.Items["ktml4_props"];
                Hashtable props = (Hashtable) allProps["properties"];
                Hashtable fileMode = (Hashtable) props["file"];
                Hashtable mediaMode = (Hashtable) props["media"];
                
                this.AllowedFileTypes = (ArrayList) fileMode["AllowedFileTypes"];
                if (mediaMode != null)
                {
                    this.AllowedMediaTypes = (ArrayList) mediaMode["AllowedFileTypes"];
                }
                else 
                {
                    this.AllowedMediaTypes = new ArrayList();
                }
            }
            
            if (this.AllowedMediaTypes.Contains(fileExtension)) 
            {
                return "media";
            }
            if (this.AllowedFileTypes.Contains(fileExtension)) 
            {
                return "documents";
            }
            
            return "unknown";
        }
        
        /// <summary>
        /// Empty until read() has got past its encoding check.
        /// </summary>
        public string GetOutputEncoding()
        {
            return this.outEncoding;
        }
    }
}
