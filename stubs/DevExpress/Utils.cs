// Stand-in for the DevExpress WinForms suite (DevExpress.Utils): the appearance and image types
// that the Telmevio controls and dialogs use, on top of System.Windows.Forms.
using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace DevExpress.Utils
{
    public enum DefaultBoolean { True, False, Default }

    public enum HorzAlignment { Default, Near, Center, Far }

    public enum VertAlignment { Default, Top, Center, Bottom }

    public class TextOptions
    {
        private HorzAlignment _hAlignment;
        private VertAlignment _vAlignment;
        internal Action Changed = () => { };

        public HorzAlignment HAlignment { get => _hAlignment; set { _hAlignment = value; Changed(); } }
        public VertAlignment VAlignment { get => _vAlignment; set { _vAlignment = value; Changed(); } }
    }

    public class AppearanceOptions
    {
        public bool UseTextOptions { get; set; }
    }

    public class AppearanceObject
    {
        public TextOptions TextOptions { get; } = new TextOptions();
        public AppearanceOptions Options { get; } = new AppearanceOptions();
    }

    /// <summary>Images kept in a WinForms ImageList.</summary>
    public class ImageCollection : Component, ISupportInitialize
    {
        public ImageCollection()
        {
            Images = new ImageCollectionImages(List);
        }

        public ImageCollection(IContainer container) : this()
        {
            container?.Add(this);
        }

        internal ImageList List { get; } = new ImageList();
        public ImageCollectionStreamer ImageStream { get; set; }
        public ImageCollectionImages Images { get; }

        public void BeginInit() { }
        public void EndInit() { }
    }

    public class ImageCollectionImages
    {
        private readonly ImageList _list;

        internal ImageCollectionImages(ImageList list)
        {
            _list = list;
        }

        public int Count => _list.Images.Count;

        /// <summary>Names the image at the index; an index without an image is left alone.</summary>
        public void SetKeyName(int index, string name)
        {
            if (index < _list.Images.Count)
                _list.Images.SetKeyName(index, name);
        }
    }

    public class ImageCollectionStreamer
    {
    }
}
