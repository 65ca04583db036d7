// Stand-in for the report viewer (CrystalDecisions.Windows.Forms): only the members that
// CS_Base.Form1 sets. It shows the plain rendering of its ReportSource in a read-only text box.
using System.Windows.Forms;
using CrystalDecisions.CrystalReports.Engine;

namespace CrystalDecisions.Windows.Forms
{
    public class CrystalReportViewer : UserControl
    {
        private readonly TextBox mPage = new TextBox();
        private object mReportSource;

        public CrystalReportViewer()
        {
            mPage.Multiline = true;
            mPage.ReadOnly = true;
            mPage.ScrollBars = ScrollBars.Both;
            mPage.Dock = DockStyle.Fill;
            mPage.Font = new System.Drawing.Font(System.Drawing.FontFamily.GenericMonospace, 10);
            Controls.Add(mPage);
        }

        public int ActiveViewIndex { get; set; }

        public string SelectionFormula { get; set; }

        public string ViewTimeSelectionFormula { get; set; }

        public bool DisplayGroupTree { get; set; }

        public object ReportSource
        {
            get { return mReportSource; }
            set
            {
                mReportSource = value;
                RefreshReport();
            }
        }

        /// <summary>The text shown: the rendering of the report source.</summary>
        public override string Text
        {
            get { return mPage.Text; }
        }

        public void RefreshReport()
        {
            ReportDocument report = mReportSource as ReportDocument;
            mPage.Text = report == null ? "" : report.Render().Replace("\n", "\r\n").Replace("\r\r\n", "\r\n");
        }
    }
}
