/*
 * Shows a document's files as a list of large icons. Each item's Tag holds the file path, and its
 * image is drawn into the shared LargeImageList when the file is added. AddDocument is meant to be
 * wrapped in BeginAddDocuments and EndAddDocuments so the list redraws once. Drop handlers add
 * external files at the end or move an existing item, and GetFileNames reads the paths back in the
 * current display order.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Vintasoft.Imaging.UI;

namespace Telmevio.Docuware.Controls
{
    /// <summary>
    /// One thumbnail per file of a document, in page order: images show a reduced copy, other
    /// files a page with their name. Files can be dropped in, dragged into another order and
    /// removed with the delete shortcut.
    /// </summary>
    public class DocumentThumbnailViewer : ListView
    {
        /// <summary>
        /// Compared after lowercasing, so .TIF and .tif both count as images.
        /// </summary>
        private static readonly string[] ImageExtensions = { ".tif", ".tiff", ".jpg", ".jpeg", ".png", ".bmp", ".gif" };

        /// <summary>What a thumbnail's Tag holds.</summary>
        public class FileIconTagData
        {
            public string Filename { get; set; }
        }

        public DocumentThumbnailViewer()
        {
            View = View.LargeIcon;
            MultiSelect = true;
            LargeImageList = new ImageList { ColorDepth = ColorDepth.Depth24Bit, ImageSize = new Size(100, 125) };
        }

        public bool AllowDrag { get; set; } = true;
        public bool DisableThumbnailContextMenu { get; set; }
        public ThumbnailAppearance FocusedThumbnailAppearance { get; set; }
        public ThumbnailAppearance HoveredThumbnailAppearance { get; set; }
        public ThumbnailAppearance NotReadyThumbnailAppearance { get; set; }
        public ThumbnailAppearance SelectedThumbnailAppearance { get; set; }
        public ThumbnailAppearance ThumbnailAppearance { get; set; }
        public bool SelectionCheckBox { get; set; }
        public Shortcut ShortcutCopy { get; set; }
        public Shortcut ShortcutCut { get; set; }
        public Shortcut ShortcutInsert { get; set; }
        public Shortcut ShortcutSelectAll { get; set; }
        public Shortcut ShortcutDelete { get; set; } = Shortcut.Del;
        public Padding TextPadding { get; set; }
        public ContextMenuStrip ThumbnailContextMenu { get => ContextMenuStrip; set => ContextMenuStrip = value; }
        public ThumbnailFlowStyle ThumbnailFlowStyle { get; set; }
        public Padding ThumbnailMargin { get; set; }
        public string ThumbnailMultipageTextFormat { get; set; }
        public string ThumbnailTextFormat { get; set; }

        public Size ThumbnailSize
        {
            get => LargeImageList.ImageSize;
            // ImageList accepts at most 256 per side, so 300x400 becomes 256x256.
            set => LargeImageList.ImageSize = new Size(Math.Min(value.Width, 256), Math.Min(value.Height, 256));
        }

        /// <summary>
        /// Falls back to the first selected item and gives -1 when nothing is focused or selected.
        /// </summary>
        public int FocusedIndex => FocusedItem?.Index ?? (SelectedIndices.Count > 0 ? SelectedIndices[0] : -1);

        /// <summary>The thumbnails; each Tag is a FileIconTagData.</summary>
        public ListViewItemCollection Images => Items;

        public void BeginAddDocuments()
        {
            BeginUpdate();
        }

        public void AddDocument(string filename, bool insertAtTop)
        {
            // The image is always appended, so its index is the last one, even when the item
            // itself goes to the top.
            LargeImageList.Images.Add(Thumbnail(filename));
            var item = new ListViewItem(Path.GetFileName(filename), LargeImageList.Images.Count - 1)
            {
                Tag = new FileIconTagData { Filename = filename },
                ToolTipText = filename,
            };
            Items.Insert(insertAtTop ? 0 : Items.Count, item);
        }

        public void EndAddDocuments()
        {
            EndUpdate();
        }

        public IEnumerable<string> GetFileNames()
        {
            // Every Tag must be a FileIconTagData, or the cast throws; ToList returns a snapshot
            // of the paths.
            return Items.Cast<ListViewItem>().Select(i => ((FileIconTagData)i.Tag).Filename).ToList();
        }

        private Image Thumbnail(string filename)
        {
            var size = LargeImageList.ImageSize;
            var thumbnail = new Bitmap(size.Width, size.Height);
            using (var g = Graphics.FromImage(thumbnail))
            {
                g.Clear(Color.White);
                g.DrawRectangle(Pens.Gray, 0, 0, size.Width - 1, size.Height - 1);
                try
                {
                    // Non-image extensions and images that fail to load both fall through to the
                    // name drawing below.
                    if (ImageExtensions.Contains(Path.GetExtension(filename).ToLowerInvariant()))
                        using (var image = Image.FromFile(filename))
                        {
                            // Fits inside a 2-pixel margin, keeping the aspect ratio. For 100x125
                            // and a 2480x3508 page, the scale is min(96/2480, 121/3508) ≈ 0.0345,
                            // so about 86x121. A 50x50 image scales up by 1.92 to 96x96.
                            float scale = Math.Min((float)(size.Width - 4) / image.Width, (float)(size.Height - 4) / image.Height);
                            g.DrawImage(image, 2, 2, image.Width * scale, image.Height * scale);
                            // The using block disposes the source image before the thumbnail is
                            // returned.
                            return thumbnail;
                        }
                }
                catch (Exception)
                {
                    // A file that cannot be read as an image shows its name like any other file.
                }
                // The name wraps inside the rectangle, 4 pixels in from each edge.
                g.DrawString(Path.GetFileName(filename), Font, Brushes.Black, new RectangleF(4, 4, size.Width - 8, size.Height - 8));
            }
            return thumbnail;
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
            // KeyData includes modifiers, so with the default Del, Shift+Del does nothing. The
            // selection is copied first because removing items changes SelectedItems.
            if (ShortcutDelete != Shortcut.None && (Keys)ShortcutDelete == e.KeyData)
                foreach (var item in SelectedItems.Cast<ListViewItem>().ToList())
                    Items.Remove(item);
        }

        protected override void OnItemDrag(ItemDragEventArgs e)
        {
            base.OnItemDrag(e);
            // The item itself is the drag data, which OnDragEnter and OnDragDrop recognize by its
            // ListViewItem type.
            if (AllowDrag)
                DoDragDrop(e.Item, DragDropEffects.Move);
        }

        protected override void OnDragEnter(DragEventArgs e)
        {
            base.OnDragEnter(e);
            // Files from outside are copied in, an item from the list is moved, and anything else
            // is refused.
            e.Effect = e.Data.GetDataPresent(DataFormats.FileDrop) ? DragDropEffects.Copy
                : e.Data.GetDataPresent(typeof(ListViewItem)) ? DragDropEffects.Move : DragDropEffects.None;
        }

        /// <summary>Dropped files are added at the end; a dragged thumbnail moves to where it is dropped.</summary>
        protected override void OnDragDrop(DragEventArgs e)
        {
            base.OnDragDrop(e);
            if (e.Data.GetData(DataFormats.FileDrop) is string[] files)
            {
                BeginAddDocuments();
                foreach (var file in files)
                    AddDocument(file, false);
                EndAddDocuments();
            }
            else if (e.Data.GetData(typeof(ListViewItem)) is ListViewItem item)
            {
                var point = PointToClient(new Point(e.X, e.Y));
                var target = GetItemAt(point.X, point.Y);
                // The index is taken before removal. In A,B,C,D, dropping A on C gives B,C,A,D,
                // and dropping D on B gives A,D,B,C. Dropping on empty space puts the item at the
                // end.
                int index = target == null ? Items.Count - 1 : target.Index;
                Items.Remove(item);
                // Math.Min keeps the index within the list, which is one shorter after the
                // removal.
                Items.Insert(Math.Min(index, Items.Count), item);
            }
        }
    }
}
