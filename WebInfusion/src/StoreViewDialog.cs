using System;
using System.ComponentModel;
using System.Threading.Tasks;
using System.Drawing;
using System.Windows.Forms;
using DocuWare.WebIntegration;
using System.Diagnostics.CodeAnalysis;
using System.Collections.Generic;

namespace Telmevio.WebInfusion
{
    /// <summary>
    /// Shows a web-client dialog in a browser control.
    /// </summary>
    public class StoreViewDialog : Form
    {
        #region Fields

        private readonly IntegrationType _integrationType;
        private readonly string _docids;
        private int _storedDocumentId=0;

        public const string ABOUT_BLANK = "about:blank";
        /// <summary>
        /// true when this form was non-modally activated while its browser control has input focus
        /// </summary>
        private bool _browserFocused = false;

        /// <summary>
        /// Our @WebBrowser control instance
        /// </summary>
        private WebBrowser browserControl;

        #endregion

        #region Properties

        /// <summary>
        /// Gets the used @WebBrowser control instance
        /// </summary>
        public WebBrowser Browser
        {
            get { return browserControl; }
        }

        /// <summary>
        /// Gets or sets the script data. This script is used to trigger the redirect in the WebClient script.
        /// </summary>
        /// <value>Json-Data</value>
        public string ScriptData { get; set; }

        /// <summary>
        /// TelmeVio Form Data
        /// </summary>
        public StoreViewDocument Document { get; set; }
        
        #endregion
        #region Constructors

   

        /// <summary>
        /// Initializes a new instance of the @StoreViewDialog class
        /// </summary>
        public StoreViewDialog(IntegrationType integrationType, string docids)
        {
            _integrationType = integrationType;
            _docids = docids;
            // SetScriptData reads _integrationType and _docids, so both must be assigned before
            // this call.
            SetScriptData();

            InitializeComponent();

            browserControl.DocumentCompleted += OnDocumentCompleted;
            // Scripts call StoreCompleted, EnhanceDocument and Completed as window.external
            // members, so renaming them breaks the script built in SetScriptData.
            browserControl.ObjectForScripting = this;

        }

        private async void OnDocumentCompleted(object sender, WebBrowserDocumentCompletedEventArgs e)
        {

            // OnDocumentCompleted also fires for the about:blank navigation made after the dialog
            // closes. That page has no web client, so nothing is injected into it.
            if (e.Url.AbsoluteUri == ABOUT_BLANK)
                return;

            // isReadyForPlatformUI must be defined before it is polled, because the loop below
            // calls it by name.
            InjectIsReadyScript();

            var tries = 0;

            // Polls up to 4 times, 250 ms apart, so it waits about one second at most; the page's
            // scripts run meanwhile. If WebClient never appears in that time, ScriptData is not
            // run for this page.
            while (tries < 4)
            {
                bool isReady = (bool) Browser.Document.InvokeScript("isReadyForPlatformUI");

                if (!isReady)
                {
                    await Task.Delay(250);
                    tries++;
                }
                else
                {
                    if (!String.IsNullOrEmpty(ScriptData))
                        Browser.Document.InvokeScript("eval", new object[] { ScriptData });

                    break;
                }
            }
        }


        #endregion


        #region Dialog Events

        /// <summary>
        /// Fired on form activation
        /// </summary>
        private void StoreViewDialog_Activated(object sender, EventArgs e)
        {
            // set focus to browser control when form is restored from background
            if (_browserFocused && this.browserControl.Document != null)
            {
                this.browserControl.Document.Focus();
                // The flag is reset so focus is restored only once per deactivation.
                _browserFocused = false;
            }
        }

        /// <summary>
        /// Fired on form deactivation
        /// </summary>
        private void StoreViewDialog_Deactivate(object sender, EventArgs e)
        {
            // remember focus-state of this form control when the form is deactivated
            if (this.browserControl.Focused)
            {
                this._browserFocused = true;
            }
        }

        /// <summary>
        /// Fired on window closing
        /// </summary>
        protected void OnClosing(FormClosingEventArgs e)
        {
            try
            {
            }
            catch
            {
            }
        }
        #endregion

        #region Protected method
        protected virtual void InjectIsReadyScript()
        {
            // The page is ready once a non-null global WebClient exists.
            Browser.Document.InvokeScript("eval", new object[]{"function isReadyForPlatformUI(){return typeof WebClient != 'undefined' && WebClient != null;}"});
        }
        [SuppressMessage("Microsoft.Naming", "CA1719:ParameterNamesShouldNotMatchMemberNames")]
        public void StoreCompleted(object args)
        {
            try
            {
                dynamic jsArgs = args;
                var storeResult = jsArgs.storeResult;
                var docInfo = jsArgs.resultDocumentInfo;
                int sourceId = (int) storeResult.sourceDocId;
                // A non-zero id here is the only thing that makes Completed report OK. If any
                // member is missing, the id stays 0.
                _storedDocumentId = (int) docInfo.docId;
            }
            catch
            {
            }
        }

        public void EnhanceDocument(object js)
        {
            try
            {
                dynamic jsArgs = js;
                dynamic doc = jsArgs.document;

                if (Document == null)
                {
                    return;
                }

                if (Document.Fields == null || Document.Fields.Count == 0)
                {
                    return;
                }
                StoreViewField field = null;
                // Collects the names already present on the web client document. Fields in
                // Document.Fields that are not in this list are appended after the loop, so no
                // field is added twice.
                List<string> overridedFields = new List<string>();
                int fieldCount = (int) doc.Fields.length;
                for (int i = 0; i < fieldCount; i++)
                {
                    // fieldAt, setValueAt and addField are helpers defined in the enhanceDocument
                    // script, and these names must match it.
                    dynamic jsField = jsArgs.fieldAt(i);
                    string fieldName = jsField.FieldName as string;
                    if (Document.Fields.TryGetValue(fieldName, out field))
                    {
                        overridedFields.Add(fieldName);
                        if (field.ReadOnly)
                        {
                            // ReadOnly is applied independently of OverrideValue, so a field can
                            // be locked while keeping the value the web client already has.
                            jsField.ReadOnly = true;
                        }
                        if (field.OverrideValue)
                        {
                            // The script helper also sets IsNull to true when the value is null.
                            jsArgs.setValueAt(i, field.Item);
                        }
                    }
                }

                foreach (var storeField in Document.Fields.Values)
                {
                    if(overridedFields.Contains(storeField.FieldName) ){
                        continue;
                    }

                    // GetItemType becomes the field's ItemElementName in the script.
                    jsArgs.addField(storeField.FieldName, storeField.FieldLabel, storeField.Item, storeField.GetItemType(),storeField.IsNull,storeField.ReadOnly);
                }
            }
            catch
            {

            }


        }

        public void Completed(params object[] args)
        {
            // A result of 0 means no store was reported, so the dialog closes with Cancel, which
            // maps to ResultType.Canceled.
            DialogResult= _storedDocumentId!=0? DialogResult.OK:DialogResult.Cancel;
            Close();
        }

        #endregion

        #region Script-Methods

        internal void LoadUri(string uri)
        {
            browserControl.Navigate(uri);
        }

        public ResultType Show(string requestUri)
        {
            var result = ResultType.Completed;

            try
            {
                LoadUri(requestUri);

                result = ShowBrowserDialog();
            }
            catch
            {
                // Any exception from navigating or showing the dialog is reported as Error.
                result = ResultType.Error;
            }

            return result;
        }

        /// <summary>
        /// Show browser dialog.
        /// </summary>
        /// <returns>browser dialog result</returns>
        private ResultType ShowBrowserDialog()
        {
            // Terminal server sessions use SetDefaultSize instead of the fixed 880x700 size at
            // 10,10.
            if (!SystemInformation.TerminalServerSession)
            {
                SetDialogPosition();
            }
            else
            {
                SetDefaultSize();
            }

            var dialogResult = ShowDialog();
            // Unloads the web client page once the dialog has closed. OnDocumentCompleted ignores
            // this navigation.
            LoadUri(StoreViewDialog.ABOUT_BLANK);

            switch (dialogResult)
            {
                case DialogResult.Cancel:
                    return ResultType.Canceled;

                case DialogResult.OK:
                    return ResultType.Completed;

                case DialogResult.Abort:
                    return ResultType.Error;

                // Any other DialogResult maps to ResultType.Completed, as OK does.
                default:
                    return ResultType.Completed;
            }
        }

        /// <summary>
        /// Sets the dialog position according to Window dimensions.
        /// </summary>
        private void SetDialogPosition()
        {
            var windowSize = new Size(880, 700);
            var windowPosition = new Point(10, 10);

            if (windowSize.Width <= 0)
                windowSize.Width = 880;

            if (windowSize.Height <= 0)
                windowSize.Height = 700;

            //No position given use the parent
            if (windowPosition.X <= 0 || windowPosition.Y <= 0)
            {
                StartPosition = FormStartPosition.CenterParent;
            }
            else
            {
                Location = windowPosition;
            }

            Size = windowSize;
        }

        private void SetDefaultSize()
        {
        }

        /// <summary>
        /// Sets the script data for the current integration type.
        /// </summary>
        /// <remarks>When the integration type is none supported no script data is set.</remarks>
        [SuppressMessage("Microsoft.Globalization", "CA1303:Do not pass literals as localized parameters", MessageId = "Telmevio.WebInfusion.StoreViewDialog.set_ScriptData(System.String)")]
        [Localizable(false)]
        private void SetScriptData()
        {
            String script = String.Empty;
            switch (_integrationType)
            {
                case IntegrationType.PostURLDataProcessor_Platform:
                    // _docids is spliced unquoted into a JavaScript array literal. For example,
                    // "12,15" gives docIds: [12,15], and an empty string gives an empty array.
                    script =
                        "{docIds: [" + _docids + "],"
                        + "waitForDocContent: true,"
                        + "storeSettings: {"
                            + "isDeleteSourceAvailable: false,"
                            + "deleteSource: true,"
                            + "isPreindexSourceAvailable: false,"
                            + "onlyPreindex: false,"
                            + "isStoreAllAvailable: false},"
                        +"enhanceDocument: function(document){"
                            +"return window.external.EnhanceDocument({"
                                +"document: document,"
                                +"fieldAt: function(i){ return document.Fields[i]; },"
                                +"setValueAt: function(i,value){ document.Fields[i].Item = value; document.Fields[i].IsNull = (value == null); },"
                                +"addField: function(name,label,item,type,isNull,isReadonly){ var field = {FieldName:name, FieldLabel:label, Item:item, ItemElementName: type, IsNull: isNull, ReadOnly: isReadonly}; document.Fields.push(field); }"
                            +"});"
                        +"},"
                        + "storeCompleted: function(args){"
                        + "window.external.StoreCompleted({"
                            + "storeResult: (args.data && args.data.length > 0) ? args.data[0] : null,"
                            + "resultDocumentInfo: (args.data && args.data.length > 0 && args.data[0].resultDocumentsInfo != null && args.data[0].resultDocumentsInfo.length > 0 ) ? args.data[0].resultDocumentsInfo[0] : null});},"
                        + "completed: function(args){"
                        + "window.external.Completed(args);"
                        + "}}";
                    // WebClient.done defers wc.start until the web client object is available.
                    script = "WebClient.done(function(wc){wc.start(" + script + ");})";
                    break;

                case IntegrationType.PostURLDataProcessor:
                    // This type only hooks completion. StoreCompleted is never called, so
                    // _storedDocumentId stays 0 and Completed closes with Cancel.
                    script = "WebClient.done(function(wc){wc.dataProcessor.completed = function(){" +
                             "window.external.Completed()}})";
                    break;

                default:
                    script = String.Empty;
                    break;
            }

            // For unsupported types, ScriptData keeps its previous value (null for a new dialog),
            // and OnDocumentCompleted then evaluates nothing.
            if (!String.IsNullOrEmpty(script))
                ScriptData = script;
        }

        #endregion

        #region Windows designer generated codes


        private void StoreViewDialog_Shown(object sender, EventArgs e)
        {
            // Setting TopMost on and then off brings the dialog to the front without keeping it
            // above other windows.
            TopMost = true;
            TopMost = false;
        }

        /// <summary>
        /// Fired on form closing
        /// </summary>
        private void StoreViewDialog_FormClosing(object sender, FormClosingEventArgs e)
        {
            OnClosing(e);
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Define the IContainer component.
        /// </summary>
        private IContainer components = null;

        /// <summary>
        /// Designer method to initialize GUI components
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(StoreViewDialog));
            this.browserControl = new System.Windows.Forms.WebBrowser();
            this.SuspendLayout();
            // 
            // browserControl
            // 
            resources.ApplyResources(this.browserControl, "browserControl");
            this.browserControl.Name = "browserControl";
            // 
            // StoreViewDialog
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.browserControl);
            this.Name = "StoreViewDialog";
            this.Activated += new System.EventHandler(this.StoreViewDialog_Activated);
            this.Deactivate += new System.EventHandler(this.StoreViewDialog_Deactivate);
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.StoreViewDialog_FormClosing);
            this.Shown += new System.EventHandler(this.StoreViewDialog_Shown);
            this.ResumeLayout(false);

        }

        #endregion
    }
}
