// Stand-in for the host's type ESRI.ArcGIS.Framework.ListDialog.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.DataSourcesRaster;
using ESRI.ArcGIS.Catalog;

namespace ESRI.ArcGIS.Framework
{
    [System.Runtime.InteropServices.ProgId("esriFramework.ListDialog")]
    public class ListDialog : IListDialog
    {
        // A modal dialog that lets the user pick one of its strings; Choice is the index picked (-1 for none).
        private readonly System.Collections.Generic.List<string> items = new System.Collections.Generic.List<string>();
        public int Choice { get; private set; } = -1;
        public void AddString(string text) { items.Add(text); }
        public bool DoModal(string title, object initialChoice, int hWnd)
        {
            // This stub ignores the hWnd argument and opens the list form centred on the screen
            // with no owner window, whereas the host's dialog uses hWnd as its parent window.
            using (var form = new System.Windows.Forms.Form { Text = title, Width = 320, Height = 300, StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen })
            {
                var list = new System.Windows.Forms.ListBox { Dock = System.Windows.Forms.DockStyle.Fill };
                list.Items.AddRange(items.ToArray());
                int first = initialChoice is int n ? n : 0;
                if (first >= 0 && first < items.Count) list.SelectedIndex = first;
                var ok = new System.Windows.Forms.Button { Text = "OK", Dock = System.Windows.Forms.DockStyle.Bottom, DialogResult = System.Windows.Forms.DialogResult.OK };
                form.Controls.Add(list); form.Controls.Add(ok); form.AcceptButton = ok;
                bool chosen = form.ShowDialog() == System.Windows.Forms.DialogResult.OK && list.SelectedIndex >= 0;
                Choice = chosen ? list.SelectedIndex : -1;
                return chosen;
            }
        }
    }
}
