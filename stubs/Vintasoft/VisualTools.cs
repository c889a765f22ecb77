// Stand-in for the Vintasoft viewer tools: the viewer, the tool base classes, and the three
// tools of Vintasoft's demo code that the region editor builds on, written from their callers.
// The viewer shows no image; it hands mouse and key input to its tool at scale 1.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Vintasoft.Imaging.Ocr;

namespace Vintasoft.Imaging.UI.VisualTools
{
    public class VisualToolMouseEventArgs : EventArgs
    {
        public VisualToolMouseEventArgs(Point location)
        {
            Location = location;
        }

        public Point Location { get; }
    }

    public class VisualTool
    {
        public ImageViewer ImageViewer { get; internal set; }

        protected virtual void OnMouseDown(VisualToolMouseEventArgs e) { }
        protected virtual void OnMouseMove(VisualToolMouseEventArgs e) { }
        protected virtual void OnMouseUp(VisualToolMouseEventArgs e) { }
        protected virtual void OnKeyDown(KeyEventArgs e) { }

        internal void MouseDown(VisualToolMouseEventArgs e) => OnMouseDown(e);
        internal void MouseMove(VisualToolMouseEventArgs e) => OnMouseMove(e);
        internal void MouseUp(VisualToolMouseEventArgs e) => OnMouseUp(e);
        internal void KeyDown(KeyEventArgs e) => OnKeyDown(e);
    }

    /// <summary>Hands every input to its tools in turn.</summary>
    public class CompositeVisualTool : VisualTool
    {
        public VisualTool[] VisualTools { get; set; } = new VisualTool[0];

        private void Each(Action<VisualTool> input)
        {
            foreach (var tool in VisualTools)
            {
                tool.ImageViewer = ImageViewer;
                input(tool);
            }
        }

        protected override void OnMouseDown(VisualToolMouseEventArgs e) => Each(t => t.MouseDown(e));
        protected override void OnMouseMove(VisualToolMouseEventArgs e) => Each(t => t.MouseMove(e));
        protected override void OnMouseUp(VisualToolMouseEventArgs e) => Each(t => t.MouseUp(e));
        protected override void OnKeyDown(KeyEventArgs e) => Each(t => t.KeyDown(e));
    }

    public class ImageViewer : Control
    {
        private VisualTool _visualTool;

        public VisualTool VisualTool
        {
            get => _visualTool;
            set
            {
                _visualTool = value;
                if (value != null)
                    value.ImageViewer = this;
            }
        }

        /// <summary>
        /// The point comes back unchanged. Vintasoft's viewer instead converts it through the
        /// current zoom and scroll position into image coordinates.
        /// </summary>
        public PointF PointToImage(Point point) => point;

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            VisualTool?.MouseDown(new VisualToolMouseEventArgs(e.Location));
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            VisualTool?.MouseMove(new VisualToolMouseEventArgs(e.Location));
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            VisualTool?.MouseUp(new VisualToolMouseEventArgs(e.Location));
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
            VisualTool?.KeyDown(e);
        }
    }

    /// <summary>Objects drawn with one pen and brush.</summary>
    public class ColoredObjects<T>
    {
        public ColoredObjects(T[] items)
        {
            Items = items;
        }

        public T[] Items { get; }
        public Pen Pen { get; set; }
        public Brush Brush { get; set; }
    }

    /// <summary>Highlights objects and selects the one under a point.</summary>
    public class HighlightTool<T> : VisualTool where T : class
    {
        public List<ColoredObjects<T>> Items { get; } = new List<ColoredObjects<T>>();
        public T SelectedItem { get; set; }
        public Brush SelectedItemBrush { get; set; }
        public Pen SelectedItemPen { get; set; }

        public T FindItem(PointF point)
        {
            return Items.SelectMany(i => i.Items).LastOrDefault(i => i is RecognitionRegion region && region.Region.ToRectangle().Contains(Point.Round(point)));
        }
    }

    /// <summary>The rectangle dragged with the mouse.</summary>
    public class RectangularSelectionToolWithCopyPaste : VisualTool
    {
        private Point? _start;

        public Rectangle Rectangle { get; set; }

        protected override void OnMouseDown(VisualToolMouseEventArgs e)
        {
            _start = e.Location;
            Rectangle = new Rectangle(e.Location, Size.Empty);
        }

        protected override void OnMouseMove(VisualToolMouseEventArgs e)
        {
            if (_start.HasValue)
                Rectangle = Rectangle.FromLTRB(Math.Min(_start.Value.X, e.Location.X), Math.Min(_start.Value.Y, e.Location.Y), Math.Max(_start.Value.X, e.Location.X), Math.Max(_start.Value.Y, e.Location.Y));
        }

        protected override void OnMouseUp(VisualToolMouseEventArgs e)
        {
            OnMouseMove(e);
            _start = null;
        }
    }
}
