/*
 * Lets a user draw and pick OCR recognition regions on an image viewer by combining a rectangular
 * selection tool with a highlight tool that paints the regions. Assigning Regions rebuilds the
 * highlighted set with the region pen and brush. A click with no drag in progress selects the
 * region under the pointer. A drag of at least MIN_SELECTION_SIZE in either direction becomes a
 * new current region in the stored language. The Delete key only raises CurrentRegionDeleted, so
 * handlers must remove the region themselves.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using Vintasoft.Imaging;
using Vintasoft.Imaging.Ocr;
using Vintasoft.Imaging.UI.VisualTools;

namespace Telmevio.Imaging.Viewer_Visual_Tools
{
    public class RecognitionRegionEditorTool : CompositeVisualTool
    {
        /// <summary>
        /// OnMouseUp accepts a drag if its width or its height reaches this value, so a 12 by 4
        /// drag makes a region while a 9 by 9 drag does not.
        /// </summary>
        const int MIN_SELECTION_SIZE = 10;

        #region Fields

        HighlightTool<RecognitionRegion> _highlightTool;

        RectangularSelectionToolWithCopyPaste _selectionTool;

        RecognitionRegion[] _regions;

        /// <summary>
        /// Read only when OnMouseUp builds a new region; changing it does not alter regions that
        /// already exist.
        /// </summary>
        OcrLanguage _language;

        /// <summary>
        /// These two colors are read only in the constructor, which builds CurrentRegionBrush and
        /// CurrentRegionPen from them with alpha 128 and 192.
        /// </summary>
        Color _colorFillCurrentRegion = System.Drawing.Color.CornflowerBlue;
        Color _colorBorderCurrentRegion = System.Drawing.Color.CornflowerBlue;

        /// <summary>
        /// Copied into the highlight set only when Regions is assigned, so a new RegionsBrush or
        /// RegionsPen shows only after Regions is set again.
        /// </summary>
        Brush _regionsBrush = new SolidBrush(Color.FromArgb(24, Color.LimeGreen));
        Pen _regionsPen = new Pen(Color.FromArgb(192, System.Drawing.Color.LimeGreen));

        #endregion


        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="RecognitionRegionEditorTool"/> class.
        /// </summary>
        public RecognitionRegionEditorTool()
        {
            _selectionTool = new RectangularSelectionToolWithCopyPaste();
            _highlightTool = new HighlightTool<RecognitionRegion>();

            VisualTools = new VisualTool[] { _selectionTool, _highlightTool };

            CurrentRegionBrush = new SolidBrush(Color.FromArgb(128, _colorFillCurrentRegion));
            CurrentRegionPen = new Pen(Color.FromArgb(192, _colorBorderCurrentRegion));
        }

        #endregion



        #region Properties

        /// <summary>
        /// Recognition regions.
        /// </summary>
        public RecognitionRegion[] Regions
        {
            get
            {
                return _regions;
            }
            set
            {
                _regions = value;

                // Clearing first makes each assignment replace the shown regions; assigning null
                // leaves nothing highlighted.
                _highlightTool.Items.Clear();
                if (_regions != null)
                {
                    var highlights = new ColoredObjects<RecognitionRegion>(value);
                    highlights.Pen = RegionsPen;
                    highlights.Brush = RegionsBrush;
                    _highlightTool.Items.Add(highlights);
                }
            }
        }

        /// <summary>
        /// Gets or sets a brush for regions.
        /// </summary>
        public Brush RegionsBrush
        {
            get
            {
                return _regionsBrush;
            }
            set
            {
                _regionsBrush = value;
            }
        }

        /// <summary>
        /// Gets or sets a pen for regions.
        /// </summary>
        public Pen RegionsPen
        {
            get
            {
                return _regionsPen;
            }
            set
            {
                _regionsPen = value;
            }
        }

        /// <summary>
        /// Gets or sets a selected recognition region.
        /// </summary>
        public RecognitionRegion CurrentRegion
        {
            get
            {
                return _highlightTool.SelectedItem;
            }
            set
            {
                // Only a different value reaches the highlight tool and raises
                // CurrentRegionChanged; setting the same region again does nothing.
                if (_highlightTool.SelectedItem != value)
                {
                    _highlightTool.SelectedItem = value;

                    OnCurrentRegionChanged();
                }
            }
        }

        /// <summary>
        /// Gets or sets a color that is used to fill the current OCR region.
        /// </summary>
        public Brush CurrentRegionBrush
        {
            get
            {
                return _highlightTool.SelectedItemBrush;
            }
            set
            {
                _highlightTool.SelectedItemBrush = value;
            }
        }

        /// <summary>
        /// Gets or sets a color of border that is displayed if OCR region is selected.
        /// </summary>
        public Pen CurrentRegionPen
        {
            get
            {
                return _highlightTool.SelectedItemPen;
            }
            set
            {
                _highlightTool.SelectedItemPen = value;
            }
        }

        /// <summary>
        /// Gets or sets recognition language.
        /// </summary>
        public OcrLanguage Language
        {
            get
            {
                return _language;
            }
            set
            {
                _language = value;
            }
        }

        #endregion



        #region Methods

        protected override void OnMouseDown(VisualToolMouseEventArgs e)
        {
            base.OnMouseDown(e);

            // An empty selection rectangle means no drag has begun, so the press selects whatever
            // region lies under the pointer. The pointer is converted to image coordinates before
            // the search.
            if (_selectionTool.Rectangle.Size.IsEmpty)
                CurrentRegion = _highlightTool.FindItem(ImageViewer.PointToImage(e.Location));


        }

        protected override void OnMouseUp(VisualToolMouseEventArgs e)
        {
            base.OnMouseUp(e);

            // A region made here becomes the current region only; it is not added to Regions or to
            // the highlighted set.
            if (_selectionTool.Rectangle.Width >= MIN_SELECTION_SIZE || _selectionTool.Rectangle.Height >= MIN_SELECTION_SIZE)
            {
                RegionOfInterest roi = new RegionOfInterest(_selectionTool.Rectangle);
                CurrentRegion = new RecognitionRegion(roi, _language);
            }

            // Resetting the rectangle makes the next mouse down count as a click on an existing
            // region, not as a drag.
            _selectionTool.Rectangle = System.Drawing.Rectangle.Empty;
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);

            // With no current region, Delete does nothing.
            if (CurrentRegion == null)
                return;

            if (e.KeyCode == Keys.Delete)
                OnCurrentRegionDeleted();
        }

        /// <summary>
        /// Called only from the CurrentRegion setter after the selection really changes.
        /// </summary>
        protected void OnCurrentRegionChanged()
        {
            if (CurrentRegionChanged != null)
                CurrentRegionChanged(this, EventArgs.Empty);
        }

        protected void OnCurrentRegionDeleted()
        {
            if (CurrentRegionDeleted != null)
                CurrentRegionDeleted(this, EventArgs.Empty);
        }

        #endregion


        #region Events

        public event EventHandler CurrentRegionChanged;

        public event EventHandler CurrentRegionDeleted;

        #endregion
    }
}
