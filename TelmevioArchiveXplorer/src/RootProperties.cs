/*
 * Shows a property sheet page for the registered shell folder class that lists the product name,
 * company name and executing assembly version in a two-column list view. InitializeComponent
 * builds the list and hooks the Load event, so rows are filled only when the page loads. COM
 * registration calls Register and UnRegister to add or remove the page.
 */
using LogicNP.EZShellExtensions;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Telmevio.Common;

namespace Telmevio.ArchiveXplorer
{
    [Guid("6C1F3E2A-8B4D-4E5F-9A7B-2D3C4E5F6A7B")]
    [TargetExtension(Microsoft.Win32.RegistryHive.ClassesRoot, @"CLSID\{0C83238F-AE09-4467-89C1-5280BDD0A319}")]
    [ComVisible(true)]
    public class RootProperties : PropertySheetExtension
    {
        public RootProperties()
        {
            InitializeComponent();
        }

        private ColumnHeader propColumn;
        private ListView lvProp;
        private ColumnHeader ValueColumn;

        private void InitializeComponent()
        {
            System.Resources.ResourceManager resources = new System.Resources.ResourceManager(typeof(AssemblyInfo));
            this.lvProp = new System.Windows.Forms.ListView();
            this.propColumn = new System.Windows.Forms.ColumnHeader();
            this.ValueColumn = new System.Windows.Forms.ColumnHeader();
            this.SuspendLayout();
            // 
            // lvProp
            // 
            this.lvProp.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.propColumn,
            this.ValueColumn});
            this.lvProp.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lvProp.Name = "lvProp";
            this.lvProp.Size = new System.Drawing.Size(350, 450);
            this.lvProp.TabIndex = 0;
            this.lvProp.View = System.Windows.Forms.View.Details;
            // 
            // propColumn
            // 
            this.propColumn.Text = "Property";
            this.propColumn.Width = 145;
            // 
            // ValueColumn
            // 
            this.ValueColumn.Text = "Value";
            this.ValueColumn.Width = 185;
            // 
            // RootProperties
            // 
            this.Controls.AddRange(new System.Windows.Forms.Control[] {
            this.lvProp});
            this.Name = "AssemblyInfo";
            this.Text = "AssemblyInfo";
            this.Load += new System.EventHandler(this.RootProperties_Load);
            this.ResumeLayout(false);
        }

        private void RootProperties_Load(object sender, EventArgs e)
        {
            try
            {
                AddProperty("Product Name", Utils.GetProductName());
                AddProperty("Company Name", Utils.GetCompanyName());
                AddProperty("Product Version", System.Reflection.Assembly.GetExecutingAssembly().GetName().Version);
            }
            catch (Exception ex)
            {
                // If any lookup throws, the rows added before it remain and one error row with the
                // exception message is appended.
                AddProperty("ERROR :", ex.Message);
            }
            foreach (ColumnHeader ch in lvProp.Columns)
            {
                // A width of -2 makes each column fit the wider of its header text and its
                // contents.
                ch.Width = -2;
            }
        }

        private void AddProperty(string propName, object propValue)
        {
            System.Windows.Forms.ListViewItem prop = lvProp.Items.Add(propName);
            prop.SubItems.Add(propValue.ToString());
        }

        // Called when the extension is being registered
        [ComRegisterFunction]
        public static void Register(Type t)
        {
            PropertySheetExtension.RegisterExtension(typeof(RootProperties));
        }

        // Called when the extension is being unregistered
        [ComUnregisterFunction]
        public static void UnRegister(Type t)
        {
            PropertySheetExtension.UnRegisterExtension(typeof(RootProperties));
        }
    }
}
