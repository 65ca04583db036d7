/*
 * Tests CS_Base.Form1 against a report engine that reads text definitions; the constructor writes
 * one into a separate temporary folder for each test. The definition has two tables, Customers
 * with six fields and Orders with one, and three parameters: A with discrete defaults 1 and 2, C
 * with none, and B with a range followed by the discrete default x. Calls that open modal windows
 * run through UiScript, whose steps fill in dialogs, click buttons, and record and close message
 * boxes.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using CrystalDecisions.Windows.Forms;
using Xunit;

namespace CS_Base.Tests
{
    public class Form1Tests : IDisposable
    {
        /// <summary>
        /// xUnit makes a new instance for each test, so every test gets its own folder and Form1.
        /// </summary>
        private readonly string mDir = Path.Combine(Path.GetTempPath(), "csbase-" + Guid.NewGuid().ToString("N"));
        private readonly Form1 mForm = new Form1();

        public Form1Tests()
        {
            Directory.CreateDirectory(mDir);
            string report = Path.Combine(mDir, "report.txt");
            File.WriteAllLines(report, new[]
            {
                "title Orders",
                "table Customers sales.dbo.Customers",
                "field CustomerID 7 4",
                "field Name 11 40",
                "field Note 17 100",
                "field Photo 20 0",
                "field Blob 255 16",
                "field Odd 300 1",
                "table Orders sales.dbo.Orders",
                "field Amount 8 8",
                "parameter A",
                "default 1",
                "default 2",
                "parameter C",
                "parameter B",
                "range 5 9",
                "default x",
            });
            Assert.True(mForm.OpenCrystalTemplate(report));
        }

        public void Dispose()
        {
            mForm.Dispose();
            Directory.Delete(mDir, true);
        }

        [Fact]
        public void TablesAreCountedAndNamedInOrderWithEmptyOutOfRange()
        {
            Assert.Equal(2, mForm.GetTables(true));
            Assert.Equal("Orders", mForm.GetTableName(1));
            Assert.Equal("sales.dbo.Customers", mForm.GetLocation(0));
            // An index past the last table, or below zero, gives an empty string rather than an
            // exception.
            Assert.Equal("", mForm.GetTableName(2));
            Assert.Equal("", mForm.GetLocation(-1));
        }

        [Fact]
        public void FieldsAreReadWithTheTypeCodeMapping()
        {
            Assert.Equal(6, mForm.GetFieldCount("Customers"));
            // Table names are matched case-sensitively.
            Assert.Equal(0, mForm.GetFieldCount("customers"));
            Assert.Equal("Name", mForm.GetDatabaseFieldName("Customers", 1));
            Assert.Equal(40, mForm.GetDatabaseFieldBytes("Customers", 1));
            // Codes 7, 11, 20 and 255 pass through, while 17 and 300 both give -1, the same value
            // that an unknown table gives.
            Assert.Equal(new[] { 7, 11, -1, 20, 255, -1 }, new[] { 0, 1, 2, 3, 4, 5 }.Select(i => mForm.GetDatabaseFieldType("Customers", i)));
            Assert.Equal("", mForm.GetDatabaseFieldName("Customers", 6));
            Assert.Equal(-1, mForm.GetDatabaseFieldType("Nowhere", 0));
            // Orders has one field, so index 1 is past its end.
            Assert.Equal(-1, mForm.GetDatabaseFieldBytes("Orders", 1));
        }

        private string Printed()
        {
            // The printer output goes to standard output, so it is captured by swapping
            // Console.Out; the finally block restores it even when the assertion fails.
            TextWriter stdout = Console.Out;
            StringWriter printed = new StringWriter();
            Console.SetOut(printed);
            try
            {
                Assert.True(mForm.PrintCrystalReport(true));
            }
            finally
            {
                Console.SetOut(stdout);
            }
            return printed.ToString();
        }

        [Fact]
        public void PrintAppliesTheLogonAndEachFieldsFirstDiscreteDefault()
        {
            Assert.True(mForm.ConfigureCrystalReports("salesdb", "ann", "secret"));
            string printed = Printed();
            Assert.Contains("Table Orders (sales.dbo.Orders)", printed);
            // Splitting on the logon text gives one more piece than the number of times it occurs,
            // so 2 means both tables received the logon.
            Assert.Equal(2, printed.Split(new[] { "Logon: server salesdb, user ann" }, StringSplitOptions.None).Length - 1);
            // Each parameter gets its first discrete default: A takes 1, not 2; C has none and
            // prints empty; B skips its range and takes x.
            Assert.Contains("Parameter A = 1" + Environment.NewLine + "Parameter C = " + Environment.NewLine + "Parameter B = x", printed);
        }

        [Fact]
        public void PrintFailureIsShownInAMessageBox()
        {
            List<string> seen = new List<string>();
            // No template is opened on this form, so printing fails and the NullReferenceException
            // reaches a message box, which the step records and closes.
            Form1 unopened = new Form1();
            UiScript.Run(() => unopened.PrintCrystalReport(true), () => UiScript.CloseMessage(seen));
            Assert.Contains("NullReferenceException", seen[0]);
        }

        [Fact]
        public void PreviewShowsTheReportWithItsDefaultsInTheViewer()
        {
            string shown = null, title = null;
            UiScript.Run(() => mForm.PreviewCrystalReport("Orders preview"), () =>
            {
                // mForm is never shown, so the open Form1 is the preview window; the step returns
                // false and is retried until that window is visible.
                Form1 preview = UiScript.Open<Form1>();
                if (preview == null || !preview.Visible)
                    return false;
                title = preview.Text;
                shown = UiScript.Find<CrystalReportViewer>(preview, "crystalReportViewer").Text;
                preview.Close();
                return true;
            });
            Assert.Equal("Orders preview", title);
            // The viewer turns line ends into CRLF, hence the literal \r\n here.
            Assert.StartsWith("Orders\r\nTable Customers (sales.dbo.Customers)", shown);
            Assert.Contains("Parameter A = 1\r\nParameter C = \r\nParameter B = x", shown);
        }

        private void Export(params Func<Form1, bool>[] steps)
        {
            // Each step returns false, and so waits, until a Form1 dialog is visible, and then
            // acts on the last one opened.
            Func<bool>[] onDialog = steps.Select(step => (Func<bool>)(() =>
            {
                Form1 dialog = UiScript.Open<Form1>();
                return dialog != null && dialog.Visible && step(dialog);
            })).ToArray();
            UiScript.Run(() => mForm.ExportCrystalReport(true), onDialog);
        }

        private static bool Click(Form1 dialog, string button)
        {
            // Posted, so that a modal window it opens runs outside the timer's tick.
            Button target = UiScript.Find<Button>(dialog, button);
            dialog.BeginInvoke((Action)target.PerformClick);
            return true;
        }

        private static bool Choose(Form1 dialog, string format)
        {
            UiScript.Find<ComboBox>(dialog, "ExportList").Text = format;
            return true;
        }

        [Fact]
        public void ExportListsTheFormatsAndWritesTheBrowsedFileInTheChosenFormat()
        {
            string path = Path.Combine(mDir, "out", "orders.pdf");
            List<string> seen = new List<string>();
            string[] formats = null, pathShown = new string[2];
            Export(
                dialog => { formats = UiScript.Find<ComboBox>(dialog, "ExportList").Items.Cast<object>().Select(o => o.ToString()).ToArray(); return true; },
                dialog => Click(dialog, "Browse"),
                dialog => UiScript.SaveAs(path),
                dialog => { pathShown[0] = UiScript.Find<TextBox>(dialog, "ExportPathText").Text; return Choose(dialog, "Text"); },
                dialog => { pathShown[1] = UiScript.Find<TextBox>(dialog, "ExportPathText").Text; return Click(dialog, "OK"); },
                dialog => UiScript.CloseMessage(seen));
            // The list holds fourteen formats, with Xml last.
            Assert.Equal(14, formats.Length);
            Assert.Equal("Xml", formats[13]);
            Assert.Equal(path, pathShown[0]);
            // Choosing Text changes the shown path's extension from .pdf to .txt, and the file is
            // written at the changed path.
            Assert.Equal(Path.Combine(mDir, "out", "orders.txt"), pathShown[1]);
            Assert.Equal(new[] { "Export completed successfully" }, seen);
            string written = File.ReadAllText(pathShown[1]);
            Assert.StartsWith("Format: Text" + Environment.NewLine + "Orders", written);
            Assert.Contains("Parameter A = 1", written);
        }

        /// <summary>Browses to path, chooses format, presses OK and returns the message shown.</summary>
        private List<string> ExportAs(string path, string format)
        {
            List<string> seen = new List<string>();
            Export(
                dialog => Click(dialog, "Browse"),
                dialog => UiScript.SaveAs(path),
                dialog => Choose(dialog, format),
                dialog => Click(dialog, "OK"),
                dialog => UiScript.CloseMessage(seen));
            return seen;
        }

        [Fact]
        public void ExportFailureIsShownInAMessageBox()
        {
            // The destination name is taken by a folder, so the file cannot be written.
            Directory.CreateDirectory(Path.Combine(mDir, "orders.txt"));
            List<string> seen = ExportAs(Path.Combine(mDir, "orders.pdf"), "Text");
            Assert.Single(seen);
            // The single message names the file that could not be written, which is the .txt name
            // that Text gives the chosen path.
            Assert.Contains("orders.txt", seen[0]);
        }

        [Fact]
        public void HtmlExportGoesIntoItsFolderBesideTheFile()
        {
            Assert.Equal(new[] { "Export completed successfully" }, ExportAs(Path.Combine(mDir, "orders.pdf"), "HTML40"));
            // HTML40 writes orders.htm into Html40Folder, inside the chosen file's folder, not at
            // the chosen path.
            Assert.Contains("<pre>Orders", File.ReadAllText(Path.Combine(mDir, "Html40Folder", "orders.htm")));
        }

        [Fact]
        public void OkWithoutPathOrWithNoFormatOnlySaysSoAndCancelCloses()
        {
            List<string> seen = new List<string>();
            // OK with no path only shows a message. After browsing, NoFormat is refused with
            // FORMAT_NOT_SUPPORTED. Cancel then closes the dialog, which ends the blocking call.
            Export(
                dialog => Click(dialog, "OK"),
                dialog => UiScript.CloseMessage(seen),
                dialog => Click(dialog, "Browse"),
                dialog => UiScript.SaveAs(Path.Combine(mDir, "orders.pdf")),
                dialog => Choose(dialog, "NoFormat"),
                dialog => Click(dialog, "OK"),
                dialog => UiScript.CloseMessage(seen),
                dialog => Click(dialog, "Cancel"));
            Assert.Equal(new[] { "No input path has been specified. Click Browse to select the path for saving Crystal Report.", Form1.FORMAT_NOT_SUPPORTED }, seen);
            // Neither refusal wrote a file.
            Assert.Empty(Directory.GetFiles(mDir, "orders.*"));
        }
    }
}
