/*
 * A TextBox-derived server control that turns a textarea, or another control on the page, into a
 * client-side rich-text editor. During OnPreRender it works out which client element the editor
 * attaches to and configures and runs a KtmlClass from the control's properties. It then registers
 * script includes and inline script blocks with the page: an init object, globals, a per-editor
 * config, module properties and the editor's hash id. Render draws a design-time HTML placeholder
 * when there is no HttpContext; at runtime it outputs a multi-line textarea only in standalone
 * mode. OnPreRender must run before the render helpers, because it sets renderStandalone,
 * ClientIDToBindTo and ktmlClassInstance, which they read.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Design;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using AlbeLio.Common;

namespace AlbeLio.WebControls
{
  /// <summary>
  /// ParseChildren(true) makes nested markup map to properties, which is how the Toolbars inner
  /// property is filled from the page declaration.
  /// </summary>
  [ParseChildren(true)]
  [ToolboxData("<{0}:KtmlLite runat=\"server\"></{0}:KtmlLite>")]
  public class KtmlLite : TextBox
  {
    // ********************************************************************
    // CONSTANTS
    // ********************************************************************
    private const string KTML_BASIC = "KTML Basic";
    /// <summary>
    /// Category names group the properties in the designer's property grid.
    /// </summary>
    private const string KTML_SECURITY = "KTML Security";
    private const string KTML_ADVANCED = "KTML Advanced";
    private const string KTML_TOOLBARS = "KTML Toolbars";

    /// <summary>
    /// Stays null until OnPreRender creates and executes it, so RenderKTML4ScriptModules and
    /// RenderKTML4ID only work after that point.
    /// </summary>
    private KtmlClass ktmlClassInstance;

    // ********************************************************************
    // PROPERTIES EXPOSED IN A VISUAL ENVIRONMENT
    // ********************************************************************

    //misc properties
    [Browsable(false)]
    public bool DevelopmentMode { get { return _developmentMode; } set { _developmentMode = value; } }

    //KTML Basic properties
    private string _controlToBindTo = "";
    /// <summary>
    /// Width and Height live in their own fields instead of the base TextBox; Render copies them
    /// into base.Width and base.Height just before drawing the textarea.
    /// </summary>
    private Unit _width = new Unit(450);
    private Unit _height = new Unit(350);
    private bool _autoFocus = true;
    /// <summary>
    /// The design-time rich preview draws its toolbar band only when this is ShowToolbars.Load.
    /// </summary>
    private ShowToolbars _showToolbars = ShowToolbars.Load;
    private bool _renderRichEditor = true;
    private bool _showPropertyInspector = true;
    private bool _stripServerLocation = true;
    /// <summary>
    /// For Custom, the entries in _toolbars (for example those declared in markup) are kept and
    /// config-file toolbars are appended; every other preset replaces the list in
    /// RenderKTML4ScriptConfig.
    /// </summary>
    private ToolbarPresets _toolbarPresets = ToolbarPresets.All;
    private ArrayList _toolbars = new ArrayList();

    // files and folders
    private string _configFile = "~/includes/ktm/ktml4.config.xml";
    private bool _allowedModuleFilebrowser = true;
    private string _cssFile = "~/includes/ktm/styles/KT_styles.css";

    // uploads
    private string _documentsFolder = "~/uploads/files";
    private string _mediaFolder = "~/uploads/media";
    /// <summary>
    /// Stored as wildcard patterns; OnPreRender strips the dots and asterisks before passing them
    /// on, so "*.doc" becomes "doc".
    /// </summary>
    private string[] _allowedDocumentTypes = new string[] { "*.doc", "*.txt", "*.pdf", "*.csv", "*.xls", "*.rtf", "*.sxw", "*.odt" };
    private string[] _allowedMediaTypes = new string[] { "*.bmp", "*.jpg", "*.jpeg", "*.gif", "*.png" };
    /// <summary>
    /// Passed as a string to the filebrowser module's MaxFileSize property.
    /// </summary>
    private int _maximumFileSize = 1024;

    // XHTML flags
    private bool _viewCodeAsXhtml = true;
    private bool _saveCodeAsXhtml = true;

    /// <summary>
    /// IncludesUrl is the root above "includes/"; OnPreRender strips a trailing "includes/ktm" from
    /// it, so either form may be given.
    /// </summary>
    [Browsable(false)]
    public string IncludesUrl { get { return _includesUrl; } set { _includesUrl = value; } }
    /// <summary>
    /// When left empty, OnPreRender uses DocumentsFolder itself as the upload URL.
    /// </summary>
    [Browsable(false)]
    public string DocumentsFolderUrl { get { return _documentsFolderUrl; } set { _documentsFolderUrl = value; } }
    /// <summary>
    /// When left empty, OnPreRender uses MediaFolder itself as the upload URL.
    /// </summary>
    [Browsable(false)]
    public string MediaFolderUrl { get { return _mediaFolderUrl; } set { _mediaFolderUrl = value; } }

    private string _includesUrl = "~";
    private string _documentsFolderUrl = "";
    private string _mediaFolderUrl = "";

    //server side debugging
    private string _debuggerParams = "false";
    [Browsable(false)]
    public string DebuggerParams { get { return _debuggerParams; } set { _debuggerParams = value; } }

    /// <summary>
    /// If set before OnPreRender, the control skips the sibling lookup and does not render its own
    /// textarea.
    /// </summary>
    private string _clientIDToBindTo = "";
    [Browsable(false)]
    public string ClientIDToBindTo { get { return _clientIDToBindTo; } set { _clientIDToBindTo = value; } }
    
    /// <summary>
    /// Written to the editor config only when non-empty.
    /// </summary>
    private string _colorPickerCallback = "";
    [Browsable(false)]
    public string ColorPickerCallback { get { return _colorPickerCallback; } set { _colorPickerCallback = value; } }

    //testing options
    public bool ServiceTestingMode = false;
    public bool AutomateTestingMode = false;

    // ********************************************************************
    // SETTERS AND GETTERS FOR PROPERTIES EXPOSED IN A VISUAL ENVIRONMENT
    // ********************************************************************

    [PersistenceMode(PersistenceMode.Attribute)]
    public override string Text
    {
      get { return base.Text; }
      set { base.Text = value; }
    }

    [Category(KTML_BASIC)]
    [PersistenceMode(PersistenceMode.Attribute)]
    [TypeConverter(typeof(AlbeLio.WebControls.Editor.ControlToBindToEditor))]
    public string ControlToBindTo
    {
      get { return _controlToBindTo; }
      set { _controlToBindTo = value; }
    }

    [Category(KTML_BASIC)]
    [DefaultValue(450)]
    public override System.Web.UI.WebControls.Unit Width
    {
      get { return _width; }
      set { _width = value; }
    }
    [Category(KTML_BASIC)]
    [DefaultValue(350)]
    public override System.Web.UI.WebControls.Unit Height
    {
      get { return _height; }
      set { _height = value; }
    }
    [Category(KTML_ADVANCED)]
    [DefaultValue(true)]
    public bool AutoFocus
    {
      get { return _autoFocus; }
      set { _autoFocus = value; }
    }
    [Category(KTML_BASIC)]
    [DefaultValue(true)]
    public bool RenderRichEditor
    {
      get { return _renderRichEditor; }
      set { _renderRichEditor = value; }
    }
    [Category(KTML_BASIC)]
    [DefaultValue(ShowToolbars.Load)]
    public ShowToolbars ShowToolbars
    {
      get { return _showToolbars; }
      set { _showToolbars = value; }
    }
    [Category(KTML_TOOLBARS)]
    [DefaultValue(ToolbarPresets.All)]
    public ToolbarPresets ToolbarPresets
    {
      get { return _toolbarPresets; }
      set { _toolbarPresets = value; }
    }
    [Category(KTML_TOOLBARS)]
    [PersistenceMode(PersistenceMode.InnerProperty)]
    [Editor(typeof(AlbeLio.WebControls.Editor.ToolbarsEditor), typeof(System.Drawing.Design.UITypeEditor))]
    public ArrayList Toolbars
    {
      get { return _toolbars; }
    }
    [Category(KTML_BASIC)]
    [DefaultValue(true)]
    public bool ShowPropertyInspector
    {
      get { return _showPropertyInspector; }
      set { _showPropertyInspector = value; }
    }

    [Category(KTML_ADVANCED)]
    [DefaultValue("#FFFFFF")]
    public override System.Drawing.Color BackColor
    {
      get { return base.BackColor; }
      set { base.BackColor = value; }
    }

    [Category(KTML_SECURITY)]
    [DefaultValue(true)]
    public bool StripServerLocation
    {
      get { return _stripServerLocation; }
      set { _stripServerLocation = value; }
    }
    [Category(KTML_SECURITY)]
    [DefaultValue(true)]
    public bool AllowedModuleFilebrowser
    {
      get { return _allowedModuleFilebrowser; }
      set { _allowedModuleFilebrowser = value; }
    }
    [Category(KTML_BASIC)]
    [DefaultValue("~/includes/ktm/styles/KT_styles.css")]
    public string CssFile
    {
      get { return _cssFile; }
      set { _cssFile = value; }
    }

    [Category(KTML_ADVANCED)]
    [DefaultValue("~/includes/ktm/ktml4.config.xml")]
    public string ConfigFile
    {
      get { return _configFile; }
      set { _configFile = value; }
    }
    [Category(KTML_BASIC)]
    [DefaultValue("~/uploads/files")]
    public string DocumentsFolder
    {
      get { return _documentsFolder; }
      set { _documentsFolder = value; }
    }
    [Category(KTML_BASIC)]
    [DefaultValue("~/uploads/media")]
    public string MediaFolder
    {
      get { return _mediaFolder; }
      set { _mediaFolder = value; }
    }
    [Category(KTML_SECURITY)]
    [TypeConverter(typeof(AlbeLio.WebControls.Editor.StringArrayConverter))]
    public string[] AllowedDocumentTypes
    {
      get { return _allowedDocumentTypes; }
      set { _allowedDocumentTypes = value; }
    }
    [Category(KTML_SECURITY)]
    [TypeConverter(typeof(AlbeLio.WebControls.Editor.StringArrayConverter))]
    public string[] AllowedMediaTypes
    {
      get { return _allowedMediaTypes; }
      set { _allowedMediaTypes = value; }
    }
    [Category(KTML_SECURITY)]
    [DefaultValue(1024)]
    public int MaximumFileSize
    {
      get { return _maximumFileSize; }
      set { _maximumFileSize = value; }
    }
    [Category(KTML_ADVANCED)]
    [DefaultValue(true)]
    public bool ViewCodeAsXhtml
    {
      get { return _viewCodeAsXhtml; }
      set { _viewCodeAsXhtml = value; }
    }
    [Category(KTML_ADVANCED)]
    [DefaultValue(true)]
    public bool SaveCodeAsXhtml
    {
      get { return _saveCodeAsXhtml; }
      set { _saveCodeAsXhtml = value; }
    }

    private bool _developmentMode = false;
    /// <summary>
    /// True by default; OnPreRender clears it when the editor is bound to another control's client
    /// id.
    /// </summary>
    private bool renderStandalone = true;
    /// <summary>
    /// Overwritten in the constructor with the executing assembly's version; shown in the
    /// design-time placeholders.
    /// </summary>
    private string AssemblyVersionString = "<KTML LITE> ver. 4.0.0.0";
    /// <summary>
    /// Compared in the browser with the client-side KtmlVersion by RenderKTML4VersionCheck.
    /// </summary>
    private string KTMLInnerVersion = "4.1.0";

    public KtmlLite()
    {
      AssemblyVersionString = "<KTML LITE> ver. " + System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString();
      // Sets the base color directly so the default matches the BackColor DefaultValue.
      base.BackColor = ColorTranslator.FromHtml("#FFFFFF");
    }

    /// <summary>
    /// Runs the whole server-side setup before rendering. First it resolves the target client id,
    /// then it configures and executes KtmlClass. Last, it registers scripts in order, so that
    /// "&lt;id&gt;_config" is declared before the modules block that fills its module_props.
    /// </summary>
    protected override void OnPreRender(EventArgs e)
    {
      // overwritting
      if (this.ClientIDToBindTo == "")
      {
        if (this.ControlToBindTo != "")
        {
          this.renderStandalone = false;
          // Fallback: if no sibling has a matching ID, the raw server ID is used as the client id.
          this.ClientIDToBindTo = this.ControlToBindTo;
          System.Web.UI.Control parentControl = this.Parent;
          // Only the direct children of Parent are searched, so a target nested deeper or in
          // another container keeps the raw-ID fallback.
          for (int i = 0; i < parentControl.Controls.Count; i++)
          {
            object child = parentControl.Controls[i];
            System.Type childType = child.GetType();
            // ID and ClientID are read through reflection; the first child whose ID equals
            // ControlToBindTo wins and the loop stops.
            string childID = (string)childType.InvokeMember("ID", System.Reflection.BindingFlags.GetProperty, null, child, null);
            if (childID == this.ControlToBindTo)
            {
              this.ClientIDToBindTo = (string)childType.InvokeMember("ClientID", System.Reflection.BindingFlags.GetProperty, null, child, null);
              break;
            }
          }
        }
      } else {
        this.renderStandalone = false;
      }

      if (this.renderStandalone) {
        // Example: a standalone control with ClientID "ctl00_Body" gets editor scripts keyed
        // "KTML4ScriptConfig_ctl00_Body" and so on.
        this.ClientIDToBindTo = this.ClientID;
      }

      // instantiate the KTML server-side logic
      this.ktmlClassInstance = new KtmlClass(this.ClientIDToBindTo, this.Context);
      // ConfigFile is set before the module properties and before Execute.
      this.ktmlClassInstance.ConfigFile = this.ConfigFile;
      // paths
      this.ktmlClassInstance.SetModuleProperty("filebrowser", "AllowedModule", this.AllowedModuleFilebrowser.ToString().ToLower(), false);
      this.ktmlClassInstance.SetModuleProperty("file", "UploadFolder", this.DocumentsFolder, false);
      // An empty DocumentsFolderUrl falls back to the folder path, so "~/uploads/files" serves as
      // both the folder and its URL.
      this.ktmlClassInstance.SetModuleProperty("file", "UploadFolderUrl", this.DocumentsFolderUrl == "" ? this.DocumentsFolder : this.DocumentsFolderUrl, true);
      // Example: {"*.doc","*.txt"} is joined to "*.doc,*.txt", has its dots removed to give
      // "*doc,*txt", then its asterisks removed to give "doc,txt".
      this.ktmlClassInstance.SetModuleProperty("file", "AllowedFileTypes", String.Join(",", this.AllowedDocumentTypes).Replace(".", "").Replace("*", ""), true);
      this.ktmlClassInstance.SetModuleProperty("media", "UploadFolder", this.MediaFolder, false);
      this.ktmlClassInstance.SetModuleProperty("media", "UploadFolderUrl", this.MediaFolderUrl == "" ? this.MediaFolder : this.MediaFolderUrl, true);
      this.ktmlClassInstance.SetModuleProperty("media", "AllowedFileTypes", String.Join(",", this.AllowedMediaTypes).Replace(".", "").Replace("*", ""), true);
      this.ktmlClassInstance.SetModuleProperty("filebrowser", "MaxFileSize", this.MaximumFileSize.ToString(), true);
      this.ktmlClassInstance.SetModuleProperty("filebrowser", "RejectedFolders", "", false);
      this.ktmlClassInstance.SetModuleProperty("css", "PathToStyle", this.CssFile, true);

      // handle the list of Custom Modules
      ArrayList modulesConfigArray = KtmlFunctions.GetConfigArray(this.Context, this.ConfigFile, "KTML4_custom_modules");
      if (modulesConfigArray != null)
      {
        for (int i = 0; i < modulesConfigArray.Count; i++)
        {
          Hashtable module = (Hashtable)modulesConfigArray[i];
          string moduleName = (string)module["name"];
          if (moduleName != null)
          {
            moduleName = moduleName.Trim().ToLower();
            this.ktmlClassInstance.SetModuleProperty(moduleName, "AllowedModule", "true", true);
          }
        }
      }

      // Execute runs after all module properties are set; its UniqueHashID and ExportToJs are read
      // later by the ID, modules and testing code.
      this.ktmlClassInstance.Execute();
      // end instantiate the KTML server-side logic

      if (!this.ServiceTestingMode)
      {
        // IncludesUrl is rewritten in place, so RenderKTML4ScriptInit later sees the stripped
        // root; "~/includes/ktm/" becomes "~/".
        this.IncludesUrl = this.GetVSIncludesUrl(this.IncludesUrl);
        // A trailing "/" is ensured so that the relative "includes/..." paths below can be
        // appended directly.
        string clientIncludesLocation = KtFunctions.AddSuffixToPath(KtmlFunctions.GetClientUrl(this.Context, this.IncludesUrl), "/");
        ArrayList scriptsList = new ArrayList();
        scriptsList.Add("includes/common/js/base.js");
        scriptsList.Add("includes/common/js/utility.js");
        // Development mode lists the separate library files in load order; otherwise a single core
        // ktml.js is used. Both end with resources/ktml.js and modules.js.
        if (this.DevelopmentMode)
        {
          scriptsList.Add("includes/ktm/core/js/lib/xmlhttp.js");
          scriptsList.Add("includes/ktm/core/js/lib/undo.js");
          scriptsList.Add("includes/ktm/core/js/lib/logger.js");
          scriptsList.Add("includes/ktm/core/js/lib/language.js");
          scriptsList.Add("includes/ktm/core/ktml_devel.js");
          scriptsList.Add("includes/ktm/core/editor_devel.js");
          scriptsList.Add("includes/ktm/core/js/lib/toolbar.js");
          scriptsList.Add("includes/resources/ktml.js");
          scriptsList.Add("includes/ktm/core/modules.js");
        }
        else
        {
          scriptsList.Add("includes/ktm/core/ktml.js");
          scriptsList.Add("includes/resources/ktml.js");
          scriptsList.Add("includes/ktm/core/modules.js");
        }
        for (int i = 0; i < scriptsList.Count; i++)
        {
          // Each include is keyed by its relative path. Only the config, modules, id and display
          // blocks add ClientIDToBindTo to their keys, so several editors on one page share the
          // include keys.
          AlbeLio.Common.ClientScript.KtClientScriptManager.RegisterClientScriptBlock(this.Page, (string)scriptsList[i], RenderClientScriptInclude(clientIncludesLocation + (string)scriptsList[i]));
        }
        AlbeLio.Common.ClientScript.KtClientScriptManager.RegisterClientScriptBlock(this.Page, "KTML4IncludeCSS", this.RenderKTML4IncludeCSS(clientIncludesLocation));
        AlbeLio.Common.ClientScript.KtClientScriptManager.RegisterClientScriptBlock(this.Page, "KTML4ScriptInit", this.RenderKTML4ScriptInit());
        AlbeLio.Common.ClientScript.KtClientScriptManager.RegisterClientScriptBlock(this.Page, "KTML4Globals", this.RenderKTML4Globals());
        AlbeLio.Common.ClientScript.KtClientScriptManager.RegisterClientScriptBlock(this.Page, "KTML4VersionCheck", this.RenderKTML4VersionCheck());
        AlbeLio.Common.ClientScript.KtClientScriptManager.RegisterClientScriptBlock(this.Page, "KTML4ScriptConfig_" + this.ClientIDToBindTo, this.RenderKTML4ScriptConfig());
        AlbeLio.Common.ClientScript.KtClientScriptManager.RegisterClientScriptBlock(this.Page, "KTML4ScriptModules_" + this.ClientIDToBindTo, this.RenderKTML4ScriptModules());
        AlbeLio.Common.ClientScript.KtClientScriptManager.RegisterClientScriptBlock(this.Page, "KTML4ID_" + this.ClientIDToBindTo, this.RenderKTML4ID());
        if (this.RenderRichEditor)
        {
          // Registered as a startup script and only when RenderRichEditor is true; without it the
          // config is still emitted but no editor object is created.
          this.Page.RegisterStartupScript("KTML4Display_" + this.ClientIDToBindTo, this.RenderKTML4Display());
        }
      } else {
        // In service testing mode only the hash id block is emitted, with no includes or config.
        AlbeLio.Common.ClientScript.KtClientScriptManager.RegisterClientScriptBlock(this.Page, "KTML4ID_" + this.ClientIDToBindTo, this.RenderKTML4ID());
      }

      // needed by KTML test services
      if (this.AutomateTestingMode)
      {
        // Reads the session table "ktml4", moves this editor's entry from its UniqueHashID key to
        // the fixed key "ktml4_testing_service", and writes the table back.
        Hashtable globalKtmlSession = (Hashtable)this.Context.Session["ktml4"];
        Hashtable moduleSessionVars = (Hashtable)globalKtmlSession[this.ktmlClassInstance.UniqueHashID];
        globalKtmlSession.Remove(this.ktmlClassInstance.UniqueHashID);
        globalKtmlSession["ktml4_testing_service"] = moduleSessionVars;
        this.Context.Session["ktml4"] = globalKtmlSession;
      }
    }

    protected override void Render(HtmlTextWriter output)
    {
      // design time
      if (this.Context == null)
      {
        if (this.RenderRichEditor) {
          output.Write(this.RenderKTML4DesignRich());
        } else {
          output.Write(this.RenderKTML4DesignPlain());
        }
        return;
      }

      // runtime
      if (this.renderStandalone) {
        // In standalone mode the control renders itself as the textarea the editor attaches to;
        // when bound elsewhere, nothing is output.
        this.TextMode = TextBoxMode.MultiLine;
        base.Width = this.Width;
        base.Height = this.Height;
        if (this.ID == null || this.ID == "")
        {
          // The base TextBox writes an id attribute only when ID is set, so without one an
          // explicit id equal to ClientID is added to give the scripts an element to find.
          this.Attributes["id"] = this.ClientID; 
        }
        // Columns and Rows receive fallback values of 20 and 2 only when they are still zero.
        if (this.Columns==0)
        {
          this.Columns = 20;
        }
        if (this.Rows==0)
        {
          this.Rows = 2;
        }
        base.Render(output);
      }
    }

    /// <summary>
    /// Design-time plain preview: a textarea sized from Height and Width, colored with BackColor,
    /// and showing the version string.
    /// </summary>
    private string RenderKTML4DesignPlain() {
      string str = "<textarea style=\"background-color:{0};height:{1}px;width:{2}px;\">{3}</textarea>";
      return String.Format(str, System.Drawing.ColorTranslator.ToHtml(this.BackColor), (int)this.Height.Value, (int)this.Width.Value, this.AssemblyVersionString);
    }

    /// <summary>
    /// Design-time rich preview: a table with an optional toolbar row (85px), a middle editing row,
    /// and an optional property-inspector row (95px). The middle height is the full height minus
    /// the visible bands minus 5. Example: at 350 with both bands, 350-85-95-5 = 165. At 150 the
    /// result is negative, so both bands are dropped and the middle row takes the whole 150.
    /// </summary>
    private string RenderKTML4DesignRich()
    {
      int toolbarsHeight = 85;
      int propertyInspectorHeight = 95;
      bool showToolbars = true;
      if (this.ShowToolbars != ShowToolbars.Load)
      {
        showToolbars = false;
        toolbarsHeight = 0;
      }
      bool showPropertyInspector = this.ShowPropertyInspector;
      if (!showPropertyInspector)
      {
        propertyInspectorHeight = 0;
      }
      int fullWidth = (int)this.Width.Value;
      int fullHeight = (int)this.Height.Value;
      int middleHeight = fullHeight - toolbarsHeight - propertyInspectorHeight - 5;
      if (middleHeight < 0)
      {
        showToolbars = false;
        toolbarsHeight = 0;
        showPropertyInspector = false;
        propertyInspectorHeight = 0;
        middleHeight = fullHeight;
      }
      // Placeholders: {0} width, {1} height, {2} middle height, {3} background color, {4} version.
      // The fixed toolbar and inspector rows contain no braces, so String.Format leaves them
      // intact.
      string str = "<TABLE cellspacing=\"0\" cellpadding=\"0\" border=\"1\" bgcolor=\"#ECE9E5\" style=\"width: {0}px; height: {1}px;\">";
      if (showToolbars)
      {
        str += "<TR style=\"height: 85px;\">\r\n\t\t\t\t\t<TD style=\"font-family: Microsoft Sans Serif;font-size: 11px;\" valign=\"bottom\">\r\n\t\t\t\t\t\t<FIELDSET style=\"height: 75px;\">\r\n\t\t\t\t\t\t<LEGEND>Toobars</LEGEND>\r\n\t\t\t\t\t\t</FIELDSET>\r\n\t\t\t\t\t</TD>\r\n\t\t\t\t</TR>";
      }
      str += "<TR style=\"height: {2}px; background-color: {3};\">\r\n\t\t\t\t\t<TD style=\"font-family: Microsoft Sans Serif;font-size: 12px;\" valign=\"middle\" align=\"center\">\r\n\t\t\t\t\t<strong>{4}</strong>\r\n\t\t\t\t\t</TD>\r\n\t\t\t\t</TR>";
      if (showPropertyInspector)
      {
        str += "<TR style=\"height: 95px;\">\r\n\t\t\t\t\t<TD style=\"font-family: Microsoft Sans Serif;font-size: 11px;\" valign=\"bottom\">\r\n\t\t\t\t\t\t<FIELDSET style=\"height: 65px;\">\r\n\t\t\t\t\t\t<LEGEND>Property Inspector</LEGEND>\r\n\t\t\t\t\t\tThis is the &quot;Property Inspector&quot; panel. Special options will\r\n\t\t\t\t\t\tappear in this space once you select elements like TABLE, TR, TD,\r\n\t\t\t\t\t\tA, IMG.\r\n\t\t\t\t\t\t</FIELDSET>\r\n\t\t\t\t\t</TD>\r\n\t\t\t\t</TR>";
      }
      str += "</TABLE>";
      // The version string starts with "<KTML LITE>", so its angle brackets are escaped before
      // being placed inside the table cell.
      return String.Format(str, fullWidth, fullHeight, middleHeight, System.Drawing.ColorTranslator.ToHtml(this.BackColor), this.AssemblyVersionString.Replace("<", "&lt;").Replace(">", "&gt;"));
    }

    /// <summary>
    /// Creates the client editor as a global variable; for "ctl00_Body" it emits ktml_ctl00_Body =
    /// new ktml('ctl00_Body').
    /// </summary>
    private string RenderKTML4Display()
    {
      string str = "\n<script type=\"text/javascript\">\n";
      str += "<!--\n";
      str += "ktml_" + this.ClientIDToBindTo + " = new ktml('" + this.ClientIDToBindTo + "');\n";
      str += "// -->\n";
      str += "</script>\n";
      return str;
    }

    /// <summary>
    /// Builds the page-wide ktml_init_object with the debugger params, the editor's script root
    /// (the includes root plus "includes/ktm/"), and the server type "aspx".
    /// </summary>
    private string RenderKTML4ScriptInit()
    {
      Hashtable ktmlInitObj = new Hashtable();
      string[] debuggerParams = this.DebuggerParams.Split(',');
      ktmlInitObj.Add("debugger_params", debuggerParams);
      ktmlInitObj.Add("path", KtFunctions.AddSuffixToPath(KtmlFunctions.GetClientUrl(this.Context, this.IncludesUrl),"/") + "includes/ktm/");
      ktmlInitObj.Add("server", "aspx");

      string str = "\n<script type=\"text/javascript\">\n";
      str += "<!--\n";
      str += "\tktml_init_object = " + KtmlFunctions.SerializeObjectToScript(ktmlInitObj, "", " ", "") + ";\n";
      str += "// -->\n";
      str += "</script>\n";
      return str;
    }

    /// <summary>
    /// Writes the stylesheet link through document.write, located under the same includes root as
    /// the scripts.
    /// </summary>
    private string RenderKTML4IncludeCSS(string clientIncludesLocation)
    {
      string str = "\n<script type=\"text/javascript\">\n";
      str += "<!--\n";
      str += "document.write('<link href=\"" + clientIncludesLocation + "includes/ktm/core/styles/ktml.css\" rel=\"stylesheet\" type=\"text/css\"/>');\n";
      str += "// -->\n";
      str += "</script>\n";
      return str;
    }

    /// <summary>
    /// Builds the per-editor config object "&lt;id&gt;_config" from the control's properties,
    /// including an empty module_props table that the later modules block fills, and the toolbar
    /// list chosen by ToolbarPresets.
    /// </summary>
    private string RenderKTML4ScriptConfig()
    {
      Hashtable ktmlConfigObj = new Hashtable();
      ktmlConfigObj.Add("width", Convert.ToInt32(this.Width.Value));
      ktmlConfigObj.Add("height", Convert.ToInt32(this.Height.Value));
      ktmlConfigObj.Add("show_toolbar", EnumTranslators.ShowToolbars(this.ShowToolbars));
      ktmlConfigObj.Add("show_pi", this.ShowPropertyInspector);
      ktmlConfigObj.Add("background_color", System.Drawing.ColorTranslator.ToHtml(this.BackColor));
      ktmlConfigObj.Add("strip_server_location", this.StripServerLocation);
      ktmlConfigObj.Add("auto_focus", this.AutoFocus);
      ktmlConfigObj.Add("module_props", new Hashtable());
      if (this.ColorPickerCallback != "")
      {
        ktmlConfigObj.Add("color_picker_filter_callback", this.ColorPickerCallback);
      }

      switch (this.ToolbarPresets)
      {
        case ToolbarPresets.Custom:
          // Custom reads toolbars from the config file's Toolbars section and appends them to the
          // current list.
          ArrayList config = KtmlFunctions.GetConfigArray(this.Context, this.ConfigFile, "Toolbars");
          if (config != null)
          {
            for (int i = 0; i < config.Count; i++)
            {
              Hashtable toolbarItems = (Hashtable)config[i];
              string arrayName = (string)toolbarItems["name"];
              string arrayRow = (string)toolbarItems["row"];
              string arrayButtons = (string)toolbarItems["buttons"];
              // Entries missing any of name, row or buttons are skipped; a row that fails to
              // convert to an integer becomes 0.
              if (arrayName != null && arrayRow != null && arrayButtons != null)
              {
                int arrayRowInt = 0;
                try
                {
                  arrayRowInt = Convert.ToInt32(arrayRow);
                }
                catch (Exception) { }
                string[] arrayButtonsArray = arrayButtons.Split(',');
                this.Toolbars.Add(new Toolbar(arrayName, arrayRowInt, arrayButtonsArray));
              }
            }
          }
          break;
        case ToolbarPresets.All:
          this._toolbars = new ArrayList();
          this.Toolbars.Add(new Toolbar("Standard", 1, new KtmlButton[] { KtmlButton.Cut, KtmlButton.Copy, KtmlButton.Paste, KtmlButton.Undo, KtmlButton.Redo, KtmlButton.FindReplace, KtmlButton.ToggleVisible, KtmlButton.ToggleEditMode, KtmlButton.ToggleFullScreen, KtmlButton.Help }));
          this.Toolbars.Add(new Toolbar("Formatting", 1, new KtmlButton[] { KtmlButton.Bold, KtmlButton.Italic, KtmlButton.Underline, KtmlButton.AlignLeft, KtmlButton.AlignCenter, KtmlButton.AlignRight, KtmlButton.AlignJustify, KtmlButton.NumberedList, KtmlButton.BulletedList, KtmlButton.Outdent, KtmlButton.Indent, KtmlButton.CleanMenu, KtmlButton.ForegroundColor, KtmlButton.BackgroundColor, KtmlButton.Superscript, KtmlButton.Subscript }));
          this.Toolbars.Add(new Toolbar("Styles", 2, new KtmlButton[] { KtmlButton.HeadingList, KtmlButton.StyleList, KtmlButton.FontTypeList, KtmlButton.FontSizeList }));
          // The Insert toolbar includes the image and file buttons only when the file browser
          // module is allowed.
          if (this.AllowedModuleFilebrowser)
          {
            this.Toolbars.Add(new Toolbar("Insert", 2, new KtmlButton[] { KtmlButton.InsertLink, KtmlButton.InsertAnchor, KtmlButton.InsertTable, KtmlButton.InsertImage, KtmlButton.InsertFile, KtmlButton.HorizontalRule, KtmlButton.InsertCharacter }));
          }
          else
          {
            this.Toolbars.Add(new Toolbar("Insert", 2, new KtmlButton[] { KtmlButton.InsertLink, KtmlButton.InsertAnchor, KtmlButton.InsertTable, KtmlButton.HorizontalRule, KtmlButton.InsertCharacter }));
          }
          this.Toolbars.Add(new Toolbar("Form", 3, new KtmlButton[] { KtmlButton.InsertForm, KtmlButton.InsertTextField, KtmlButton.InsertTextarea, KtmlButton.InsertButton, KtmlButton.InsertCheckbox, KtmlButton.InsertRadioButton, KtmlButton.InsertListMenu, KtmlButton.InsertFileField, KtmlButton.InsertHiddenField, KtmlButton.InsertFieldset, KtmlButton.InsertLabel }));
          break;
        case ToolbarPresets.Minimal:
          this._toolbars = new ArrayList();
          this.Toolbars.Add(new Toolbar("Standard", 1, new KtmlButton[] { KtmlButton.Cut, KtmlButton.Copy, KtmlButton.Paste, KtmlButton.Undo, KtmlButton.Redo, KtmlButton.FindReplace, KtmlButton.Help }));
          this.Toolbars.Add(new Toolbar("Formatting", 1, new KtmlButton[] { KtmlButton.Bold, KtmlButton.Italic, KtmlButton.Underline, KtmlButton.AlignLeft, KtmlButton.AlignCenter, KtmlButton.AlignRight, KtmlButton.AlignJustify }));
          break;
        case ToolbarPresets.TextEditing:
          this._toolbars = new ArrayList();
          this.Toolbars.Add(new Toolbar("Standard", 1, new KtmlButton[] { KtmlButton.Cut, KtmlButton.Copy, KtmlButton.Paste, KtmlButton.Undo, KtmlButton.Redo, KtmlButton.FindReplace, KtmlButton.Help }));
          this.Toolbars.Add(new Toolbar("Formatting", 1, new KtmlButton[] { KtmlButton.Bold, KtmlButton.Italic, KtmlButton.Underline, KtmlButton.AlignLeft, KtmlButton.AlignCenter, KtmlButton.AlignRight, KtmlButton.AlignJustify, KtmlButton.Subscript, KtmlButton.Superscript }));
          this.Toolbars.Add(new Toolbar("Styles", 2, new KtmlButton[] { KtmlButton.HeadingList, KtmlButton.StyleList, KtmlButton.FontTypeList, KtmlButton.FontSizeList }));
          break;
      }

      // Each Toolbar is translated to its script form in list order and stored under "buttons".
      ArrayList jsToolbars = new ArrayList();
      for (int i = 0; i < this.Toolbars.Count; i++)
      {
        jsToolbars.Add(EnumTranslators.GetJsToolbar((Toolbar)this.Toolbars[i]));
      }
      ktmlConfigObj.Add("buttons", jsToolbars);

      string str = "\n<script type=\"text/javascript\">\n";
      str += "<!--\n";
      str += "\t" + this.ClientIDToBindTo + "_config = " + KtmlFunctions.SerializeObjectToScript(ktmlConfigObj, "", " ", "") + ";\n";
      str += "// -->\n";
      str += "</script>\n";
      return str;
    }

    /// <summary>
    /// Emits a check that alerts only when the client has KtmlVersion defined and it differs from
    /// KTMLInnerVersion.
    /// </summary>
    private string RenderKTML4VersionCheck()
    {
      string str = "\n<script type=\"text/javascript\">\n";
      str += "<!--\n";
      str += "if (typeof(KtmlVersion)!=\"undefined\" && KtmlVersion!=\"" + this.KTMLInnerVersion + "\") alert(\"Please empty your browser cache. You have an older version than the current version on the server. On the server: " + this.KTMLInnerVersion + "; on the client: \" + KtmlVersion + \".\");\n";
      str += "// -->\n";
      str += "</script>\n";
      return str;
    }

    /// <summary>
    /// Copies each module's exported settings from KtmlClass.ExportToJs into
    /// "&lt;id&gt;_config['module_props']", creating the module's object first if it is absent.
    /// Every value is cast to string and emitted as an escaped quoted string; module names and keys
    /// are inserted as they are.
    /// </summary>
    private string RenderKTML4ScriptModules()
    {

      string ktmlConfigObjName = this.ClientIDToBindTo + "_config";
      string str = "\n<script type=\"text/javascript\">\n";
      str += "<!--\n";
      foreach (string name in this.ktmlClassInstance.ExportToJs.Keys)
      {
        str += "\tif (typeof " + ktmlConfigObjName + "['module_props']['" + name + "'] == 'undefined') {\n";
        str += "\t\t" + ktmlConfigObjName + "['module_props']['" + name + "'] = {};\n";
        str += "\t}\n";
        Hashtable config = (Hashtable)this.ktmlClassInstance.ExportToJs[name];
        foreach (string key in config.Keys)
        {
          str += "\t" + ktmlConfigObjName + "['module_props']['" + name + "']['" + key + "'] = '" + KtFunctions.EscapeJs((string)config[key]) + "';\n";
        }
      }
      str += "// -->\n";
      str += "</script>\n";
      return str;
    }

    /// <summary>
    /// Exposes the KtmlClass hash id as "&lt;id&gt;_id", escaped as a quoted string.
    /// </summary>
    private string RenderKTML4ID()
    {
      string str = "\n<script type=\"text/javascript\">\n";
      str += "<!--\n";
      str += "\tvar " + this.ClientIDToBindTo + "_id = '" + KtFunctions.EscapeJs(this.ktmlClassInstance.UniqueHashID) + "';\n";
      str += "// -->\n";
      str += "</script>\n";
      return str;
    }

    /// <summary>
    /// Emits $KTML4_GLOBALS under one page-wide key, filled from the KTML4_GLOBALS config section.
    /// Entries without a name are skipped, and a missing _value becomes an empty string.
    /// </summary>
    private string RenderKTML4Globals()
    {
      string str = "\n<script type=\"text/javascript\">\n";
      str += "<!--\n";
      str += "\tvar $KTML4_GLOBALS = {};\n";
      ArrayList config = KtmlFunctions.GetConfigArray(this.Context, this.ConfigFile, "KTML4_GLOBALS");
      if (config != null)
      {
        for (int i = 0; i < config.Count; i++)
        {
          Hashtable globals = (Hashtable)config[i];
          string arrayName = (string)globals["name"];
          if (arrayName != null)
          {
            string arrayValue = "";
            if ((string)globals["_value"] != null)
            {
              arrayValue = (string)globals["_value"];
            }
            // The two tag-list globals are passed through dedicated preparation functions before
            // being escaped.
            if (arrayName == "allowed_tags_list")
            {
              arrayValue = KtmlFunctions.PrepareGlobalAllowedTagList(arrayValue);
            }
            if (arrayName == "allowed_denied_list")
            {
              arrayValue = KtmlFunctions.PrepareGlobalDeniedTagList(arrayValue);
            }
            str += "\t$KTML4_GLOBALS['" + arrayName + "'] = '" + KtFunctions.EscapeJs(arrayValue) + "';\n";
          }
        }
      }
      str += "// -->\n";
      str += "</script>\n";
      return str;
    }

    private string RenderClientScriptInclude(string includeUrl)
    {
      return "<script src=\"" + includeUrl + "\" type=\"text/javascript\"></script>";
    }

    /// <summary>
    /// Normalizes backslashes to forward slashes, then strips a trailing "includes/ktm/" or
    /// "includes/ktm" case-insensitively. For example, "~\includes\ktm\" becomes "~/" and
    /// "~/Includes/KTM" also becomes "~/". Any other value is returned with only the slashes
    /// changed.
    /// </summary>
    private string GetVSIncludesUrl(string includesUrl)
    {
      string str = includesUrl.Replace("\\", "/");
      if (str.ToLower().EndsWith(("includes/ktm/").ToLower()))
      {
        str = str.Substring(0, str.Length - ("includes/ktm/").Length);
      }
      else if (str.ToLower().EndsWith(("includes/ktm").ToLower()))
      {
        str = str.Substring(0, str.Length - ("includes/ktm").Length);
      }
      return str;
    }
  }
}
