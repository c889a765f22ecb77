// Stand-in for the DevExpress tab control (DevExpress.XtraTab) on top of System.Windows.Forms.
using System.ComponentModel;
using System.Linq;
using System.Windows.Forms;

namespace DevExpress.XtraTab
{
    public class XtraTabControl : TabControl, ISupportInitialize
    {
        public XtraTabPage SelectedTabPage
        {
            get => SelectedTab as XtraTabPage;
            set => SelectedTab = value;
        }

        public void BeginInit() { }

        /// <summary>Takes out the pages that are not to be seen.</summary>
        public void EndInit()
        {
            foreach (var page in TabPages.OfType<XtraTabPage>().Where(p => !p.PageVisible).ToList())
                page.PageVisible = false;
        }
    }

    /// <summary>A tab page that PageVisible takes out of its tab control and puts back.</summary>
    public class XtraTabPage : TabPage
    {
        private bool _pageVisible = true;
        private XtraTabControl _owner;

        public bool PageVisible
        {
            get => _pageVisible;
            set
            {
                _pageVisible = value;
                var owner = Parent as XtraTabControl ?? _owner;
                if (owner == null)
                    return;
                _owner = owner;
                if (!value && owner.TabPages.Contains(this))
                    owner.TabPages.Remove(this);
                else if (value && !owner.TabPages.Contains(this))
                    owner.TabPages.Add(this);
            }
        }
    }
}
