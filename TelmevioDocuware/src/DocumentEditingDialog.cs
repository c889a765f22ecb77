/*
 * Hosts a modal dialog where the user collects, reorders and deletes document files shown as
 * thumbnails, then confirms or cancels. A static constructor registers the Vintasoft imaging
 * licenses once, before any instance exists. Callers fill the viewer through SetDocumentFiles,
 * adjust ReorderPagesEnabled and DeletePagesEnabled after construction, show the dialog, and read
 * the final list back through GetDocumentFiles. The file list lives only inside the thumbnail
 * viewer, so attaching, dragging or deleting in the UI changes what GetDocumentFiles later
 * returns. OK is refused while that list is empty.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

using DevExpress.XtraEditors;

using Telmevio.Docuware.Controls;
using Telmevio.Docuware.Properties;

using Vintasoft.Imaging.UI;

namespace Telmevio.Docuware
{
	/// <summary>
	/// Document editing dialog.
	/// </summary>
	public class DocumentEditingDialog : XtraForm
	{
		#region Static constructor

		/// <summary>
		/// Initializes static members of the <see cref="DocumentEditingDialog"/> class.
		/// </summary>
		[Localizable(false)]
		static DocumentEditingDialog()
		{
			// Runs once per application domain, before the first use of the type. A blank imaging
			// server name selects the first set of license registrations and any other value
			// selects the second set.
			if (string.IsNullOrWhiteSpace ( Vintasoft.Imaging.ImagingGlobalSettings.ServerName ) )
			{
				Vintasoft.Imaging.ImagingGlobalSettings.RegisterImaging ( "Example Licensee" , "licensee@company.example" , "<DEVELOPER_IMAGING_LICENSE_KEY>" );
				Vintasoft.Imaging.ImagingGlobalSettings.RegisterPdfReader ( "<DEVELOPER_PDF_READER_LICENSE_KEY>" );
				Vintasoft.Imaging.ImagingGlobalSettings.RegisterPdfWriter ( "<DEVELOPER_PDF_WRITER_LICENSE_KEY>" );
				Vintasoft.Imaging.ImagingGlobalSettings.RegisterOcr ( "<DEVELOPER_OCR_LICENSE_KEY>" );
				Vintasoft.Imaging.ImagingGlobalSettings.RegisterDocCleanup ( "<DEVELOPER_DOC_CLEANUP_LICENSE_KEY>" );
			}
			else
			{
				Vintasoft.Imaging.ImagingGlobalSettings.RegisterImaging ( "Example Company" , "company.example" , "<SERVER_IMAGING_LICENSE_KEY>" );
				Vintasoft.Imaging.ImagingGlobalSettings.RegisterPdfReader ( "<SERVER_PDF_READER_LICENSE_KEY>" );
				Vintasoft.Imaging.ImagingGlobalSettings.RegisterPdfWriter ( "<SERVER_PDF_WRITER_LICENSE_KEY>" );
				Vintasoft.Imaging.ImagingGlobalSettings.RegisterOcr ( "<SERVER_OCR_LICENSE_KEY>" );
				Vintasoft.Imaging.ImagingGlobalSettings.RegisterDocCleanup ( "<SERVER_DOC_CLEANUP_LICENSE_KEY>" );
			}
		}

		#endregion



		#region Constructors

		/// <summary>
		/// InitializeComponent must run here because both property setters below write straight to
		/// the viewer it creates.
		/// </summary>
		public DocumentEditingDialog ()
		{
			InitializeComponent ();
		}

		#endregion



		#region Fields

		private readonly List<string> _fileNames = new List<string>();
		bool _reorderPagesEnabled = true;
		bool _deletePagesEnabled = true;

		private IContainer components = null;
		private DevExpress.Utils.ImageCollection barManagerImages;
		private DocumentThumbnailViewer documentViewer;
		private SimpleButton btnOk;
		private SimpleButton btnCancel;
		private SimpleButton btnAttachDocument;
		#endregion



		#region Properties

		/// <summary>
		/// Enables or disables drag-and-drop reordering by switching both dragging out of and
		/// dropping into the viewer together. The backing field starts true, which matches the
		/// AllowDrop value set during initialization.
		/// </summary>
		public bool ReorderPagesEnabled {
			get {
				return _reorderPagesEnabled;
			}
			set {
				_reorderPagesEnabled = value;
				documentViewer.AllowDrag = value;
				documentViewer.AllowDrop = value;
			}
		}

		/// <summary>
		/// Controls deletion only through the Delete key binding: true maps Del to the viewer's
		/// delete shortcut and false sets Shortcut.None.
		/// </summary>
		public bool DeletePagesEnabled {
			get {
				return _deletePagesEnabled;
			}
			set {
				_deletePagesEnabled = value;
				documentViewer.ShortcutDelete = value ? Shortcut.Del : Shortcut.None;
			}
		}
		#endregion


		#region Methods

		#region Event handlers

		/// <summary>
		/// Handles the Click event of the btnAttachDocument control.
		/// </summary>
		/// <param name="sender">The source of the event.</param>
		/// <param name="e">The <see cref="EventArgs"/> instance containing the event data.</param>
		private void btnAttachDocument_Click ( object sender , EventArgs e )
		{
			AddDocuments ();
		}

		/// <summary>
		/// Handles the Click event of the btnOk control.
		/// </summary>
		/// <param name="sender">The source of the event.</param>
		/// <param name="e">The <see cref="EventArgs"/> instance containing the event data.</param>
		private void btnOk_Click ( object sender , EventArgs e )
		{
			// The check reads the viewer's current file list, so an empty dialog shows a warning
			// and stays open with DialogResult unchanged.
			if ( !GetDocumentFiles ().Any () )
			{
				XtraMessageBox.Show (
					Resources.DocumentEditingDialog_NotEnoughPagesMsg ,
					Resources.DocumentEditingDialog_NotEnoughPagesTitle ,
					MessageBoxButtons.OK ,
					MessageBoxIcon.Exclamation );

				return;
			}


			DialogResult = DialogResult.OK;
			Close ();
		}

		/// <summary>
		/// Handles the Click event of the btnCancel control.
		/// </summary>
		/// <param name="sender">The source of the event.</param>
		/// <param name="e">The <see cref="EventArgs"/> instance containing the event data.</param>
		private void btnCancel_Click ( object sender , EventArgs e )
		{
			// Setting DialogResult before Close lets a ShowDialog caller see Cancel.
			DialogResult = DialogResult.Cancel;
			Close ();
		}

		/// <summary>
		/// Handles the DoubleClick event of the documentViewer control.
		/// </summary>
		/// <param name="sender">The source of the event.</param>
		/// <param name="e">The <see cref="EventArgs"/> instance containing the event data.</param>
		private void documentViewer_DoubleClick ( object sender , EventArgs e )
		{
			// A negative FocusedIndex means no thumbnail has focus, so there is nothing to open.
			if ( documentViewer.FocusedIndex < 0 )
				return;

			// The 'as' cast gives null for thumbnails whose Tag is not file icon data, and those
			// are ignored.
			var tag = documentViewer.Images[ documentViewer.FocusedIndex ].Tag as DocumentThumbnailViewer.FileIconTagData;

			if ( tag == null )
				return;

			OpenDocument ( tag.Filename );
		}
		#endregion


		/// <summary>
		/// Adds documents chosen by the user.
		/// </summary>
		private void AddDocuments ()
		{
			using ( var dialog = new OpenFileDialog () )
			{
				dialog.Title = Resources.DocumentEditingDialog_AddDocuments_OpenDialogTitle;
				dialog.Multiselect = true;
				// Only an explicit Cancel result stops here. Any other result goes on to add the
				// selected names.
				if ( DialogResult.Cancel == dialog.ShowDialog () )
					return;

				// Attached files are passed with insertAtTop set to false, unlike callers that can
				// ask for top insertion.
				SetDocumentFiles ( dialog.FileNames ,false );
			}
		}

		/// <summary>
		/// The message fragments below are matched literally and must not be translated.
		/// </summary>
		[Localizable(false)]
		private void OpenDocument ( string filename )
		{
			try
			{
				// Starting a file path with Process.Start asks the Windows shell to open it with
				// the application associated with its file type.
				System.Diagnostics.Process.Start ( filename );
			}
			catch ( Exception ex )
			{
				// Lower-cased matching against German or English message text identifies the
				// failure where no application is associated with the file type. Other failures
				// only show the exception message.
				if ( ex.Message.ToLower ().Contains ( "keine anwendung zugeordnet" ) || ex.Message.ToLower ().Contains ( "default application assigned" ) )
				{
					// Calls the shell's OpenAs_RunDLL entry through rundll32 so the user gets the
					// "Open with" chooser for the file.
					System.Diagnostics.Process.Start ( "rundll32.exe" , "shell32.dll, OpenAs_RunDLL " + filename );
				}
				else
					XtraMessageBox.Show ( ex.Message , "Open file" , MessageBoxButtons.OK , MessageBoxIcon.Stop );
			}
		}


		#region Initialization

		/// <summary>
		/// Sets the document files.
		/// </summary>
		/// <param name="files">The new document files.</param>
		/// <param name="insertAtTop">Whether the files are inserted at the top.</param>
		public void SetDocumentFiles ( IEnumerable<string> files, bool insertAtTop )
		{
			// Begin and End bracket the whole batch, so the viewer can treat the files as one
			// addition instead of updating for each file.
			this.documentViewer.BeginAddDocuments ();

			// Every file gets the same insertAtTop flag. Passing an empty sequence still runs
			// Begin and End with nothing added.
			foreach ( string filename in files )
				this.documentViewer.AddDocument ( filename , insertAtTop );

			this.documentViewer.EndAddDocuments ();
		}



		#region Result

		/// <summary>
		/// Returns a list of files.
		/// </summary>
		public IEnumerable<string> GetDocumentFiles ()
		{
			// The list comes from the viewer, so it reflects drag reordering and deletions made
			// after SetDocumentFiles.
			return this.documentViewer.GetFileNames ();
		}

		#endregion

		#endregion

		protected override void Dispose ( bool disposing )
		{
			// components owns barManagerImages, so disposing it also releases the image
			// collection.
			if ( disposing && ( components != null ) )
			{
				components.Dispose ();
			}
			base.Dispose ( disposing );
		}

		#region Designer

		private void InitializeComponent ()
		{
			// Builds the controls in a fixed order. BeginInit and SuspendLayout here are paired
			// with EndInit and ResumeLayout at the end, so images and layout are applied once
			// after all properties are set.
			this.components = new Container ();
			ComponentResourceManager resources = new ComponentResourceManager ( typeof ( DocumentEditingDialog ) );
			ThumbnailAppearance focusedAppearance = new ThumbnailAppearance ();
			ThumbnailAppearance hoveredAppearance = new ThumbnailAppearance ();
			ThumbnailAppearance notReadyAppearance = new ThumbnailAppearance ();
			ThumbnailAppearance selectedAppearance = new ThumbnailAppearance ();
			ThumbnailAppearance thumbnailAppearance = new ThumbnailAppearance ();
			this.barManagerImages = new DevExpress.Utils.ImageCollection ( this.components );
			this.documentViewer = new DocumentThumbnailViewer ();
			this.btnCancel = new SimpleButton ();
			this.btnOk = new SimpleButton ();
			this.btnAttachDocument = new SimpleButton ();
			( (ISupportInitialize) this.barManagerImages ).BeginInit ();
			this.SuspendLayout ();
			//
			// barManagerImages
			//
			this.barManagerImages.ImageStream = (DevExpress.Utils.ImageCollectionStreamer) resources.GetObject ( "barManagerImages.ImageStream" );
			// Key 0 names the image that the attach button uses through ImageIndex 0.
			this.barManagerImages.Images.SetKeyName ( 0 , "page_white_add.png" );
			//
			// documentViewer
			//
			resources.ApplyResources ( this.documentViewer , "documentViewer" );
			this.documentViewer.AllowDrop = true;
			this.documentViewer.BackColor = Color.White;
			this.documentViewer.DisableThumbnailContextMenu = true;
			focusedAppearance.BackColor = Color.Transparent;
			focusedAppearance.BorderColor = Color.Gray;
			focusedAppearance.BorderStyle = ButtonBorderStyle.Dotted;
			focusedAppearance.BorderWidth = 1;
			this.documentViewer.FocusedThumbnailAppearance = focusedAppearance;
			// With four arguments the first value is alpha, so 210 of 255 gives a partly
			// transparent hover fill and border.
			hoveredAppearance.BackColor = Color.FromArgb ( 210 , 186 , 210 , 235 );
			hoveredAppearance.BorderColor = Color.FromArgb ( 210 , 186 , 210 , 235 );
			hoveredAppearance.BorderStyle = ButtonBorderStyle.Solid;
			hoveredAppearance.BorderWidth = 2;
			this.documentViewer.HoveredThumbnailAppearance = hoveredAppearance;
			this.documentViewer.Name = "documentViewer";
			notReadyAppearance.BackColor = Color.Black;
			notReadyAppearance.BorderColor = Color.Black;
			notReadyAppearance.BorderStyle = ButtonBorderStyle.Solid;
			notReadyAppearance.BorderWidth = 0;
			this.documentViewer.NotReadyThumbnailAppearance = notReadyAppearance;
			selectedAppearance.BackColor = Color.FromArgb ( 170 , 238 , 253 );
			selectedAppearance.BorderColor = Color.FromArgb ( 153 , 222 , 253 );
			selectedAppearance.BorderStyle = ButtonBorderStyle.Solid;
			selectedAppearance.BorderWidth = 1;
			this.documentViewer.SelectedThumbnailAppearance = selectedAppearance;
			// Copy, cut, insert and select-all shortcuts are turned off, which leaves Delete as
			// the only editing key. DeletePagesEnabled controls it.
			this.documentViewer.SelectionCheckBox = false;
			this.documentViewer.ShortcutCopy = Shortcut.None;
			this.documentViewer.ShortcutCut = Shortcut.None;
			this.documentViewer.ShortcutInsert = Shortcut.None;
			this.documentViewer.ShortcutSelectAll = Shortcut.None;
			this.documentViewer.TextPadding = new Padding ( 0 , 3 , 0 , 0 );
			thumbnailAppearance.BackColor = Color.Transparent;
			thumbnailAppearance.BorderColor = Color.Transparent;
			thumbnailAppearance.BorderStyle = ButtonBorderStyle.Solid;
			thumbnailAppearance.BorderWidth = 1;
			this.documentViewer.ThumbnailAppearance = thumbnailAppearance;
			// The thumbnail context menu is both disabled and cleared, so right-clicking offers no
			// page commands.
			this.documentViewer.ThumbnailContextMenu = null;
			this.documentViewer.ThumbnailFlowStyle = ThumbnailFlowStyle.WrappedRows;
			this.documentViewer.ThumbnailMargin = new Padding ( 3 );
			this.documentViewer.ThumbnailMultipageTextFormat = "";
			this.documentViewer.ThumbnailSize = new Size ( 100 , 125 );
			this.documentViewer.ThumbnailTextFormat = "";
			// Double-click is the only way to open a file from the viewer, and it goes through
			// OpenDocument.
			this.documentViewer.DoubleClick += new EventHandler ( this.documentViewer_DoubleClick );
			//
			// btnCancel
			//
			resources.ApplyResources ( this.btnCancel , "btnCancel" );
			this.btnCancel.Name = "btnCancel";
			this.btnCancel.Click += new EventHandler ( this.btnCancel_Click );
			//
			// btnOk
			//
			resources.ApplyResources ( this.btnOk , "btnOk" );
			this.btnOk.Name = "btnOk";
			this.btnOk.Click += new EventHandler ( this.btnOk_Click );
			//
			// btnAttachDocument
			//
			resources.ApplyResources ( this.btnAttachDocument , "btnAttachDocument" );
			// Index 0 points to the single image keyed above in barManagerImages.
			this.btnAttachDocument.ImageIndex = 0;
			this.btnAttachDocument.ImageList = this.barManagerImages;
			this.btnAttachDocument.Name = "btnAttachDocument";
			this.btnAttachDocument.Click += new EventHandler ( this.btnAttachDocument_Click );
			//
			// DocumentEditingDialog
			//
			resources.ApplyResources ( this , "$this" );
			this.AutoScaleMode = AutoScaleMode.Font;
			// The order controls are added in sets their z-order, which matters for how docked or
			// anchored controls are laid out.
			this.Controls.Add ( this.btnAttachDocument );
			this.Controls.Add ( this.btnOk );
			this.Controls.Add ( this.btnCancel );
			this.Controls.Add ( this.documentViewer );
			this.MinimizeBox = false;
			this.Name = "DocumentEditingDialog";
			( (ISupportInitialize) this.barManagerImages ).EndInit ();
			// Passing false applies the pending layout without forcing an immediate layout pass.
			this.ResumeLayout ( false );
		}

		#endregion
		#endregion
	}
}
