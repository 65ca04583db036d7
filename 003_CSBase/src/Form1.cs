/*
 * Loads a Crystal Reports template and, depending on which public entry point is called, shows it
 * in a modal preview window, exports it to a file through a modal format-and-destination dialog,
 * or sends it straight to the printer. OpenCrystalTemplate must run first, because it sets the
 * ReportDocument that every other method reads. ConfigureCrystalReports then applies one set of
 * logon details to every table, and the Get methods let a caller walk tables and fields by
 * zero-based position or exact name. Before any preview, export or print, parameter defaults are
 * gathered into m_parameters and then applied to the report's parameter fields by position. In the
 * export dialog, Browse and the format list keep exportPath, the path box and the list in step,
 * and OK runs ExportSetup, ExportSelection and ExportCompletion in that order, sharing the option
 * objects and path parts through fields.
 */
using System;
using System.Drawing;
using System.Collections;
using System.ComponentModel;
using System.Windows.Forms;
using CrystalDecisions.CrystalReports.Engine;
using CrystalDecisions.Shared;
using System.IO;
namespace CS_Base
{
    /// <summary>
    /// One form class serves three modes. Which controls exist depends on whether
    /// InitializePrintPreviewComponent or InitializeExportComponent ran; the print path builds no
    /// controls at all.
    /// </summary>
    public class Form1 : System.Windows.Forms.Form
    {
        /// <summary>
        /// Shown by ExportCompletion when ExportSelection has left selectedNoFormat true.
        /// </summary>
        public const string FORMAT_NOT_SUPPORTED = "The selected format is not supported.";
        private System.ComponentModel.IContainer components;
        private CrystalDecisions.Windows.Forms.CrystalReportViewer crystalReportViewer;
        /// <summary>
        /// Set by OpenCrystalTemplate. Every table, logon, parameter, preview, export and print
        /// method dereferences it, so calling any of them first fails with a
        /// NullReferenceException.
        /// </summary>
        private CrystalDecisions.CrystalReports.Engine.ReportDocument crReportDocument;
        /// <summary>
        /// Overwritten with the document's table collection at the start of each table query, so it
        /// carries nothing from one call to the next.
        /// </summary>
        private CrystalDecisions.CrystalReports.Engine.Tables crTables;
        /// <summary>
        /// Created by ConfigureCrystalReports; this single object is assigned into every table's
        /// logon info.
        /// </summary>
        private CrystalDecisions.Shared.ConnectionInfo crConnectionInfo;
        private string ReportName;
        private string RptTitle;
        /// <summary>
        /// Full destination path of the export. It is "" until Browse completes, and afterwards
        /// exportTypesList_TextChanged keeps it equal to ExportPathText.
        /// </summary>
        private string exportPath;
        /// <summary>
        /// Directory part (with its trailing separator) and file part of exportPath, both set by
        /// ExportSetup and read by the HTML configure methods.
        /// </summary>
        private string baseDirExportPath;
        private string baseDirFileName;
        /// <summary>
        /// Queue of parameter values as strings, one per parameter field in field order.
        /// GetDefaultValuesFromParameterFields fills it and SetCurrentValuesForParameterFields
        /// empties it from the front.
        /// </summary>
        private System.Collections.ArrayList m_parameters;
        private CrystalDecisions.Shared.DiskFileDestinationOptions diskFileDestinationOptions;
        /// <summary>
        /// Both option objects are recreated by ExportSetup on each OK click, filled by one
        /// Configure method, and then passed to Export.
        /// </summary>
        private CrystalDecisions.Shared.ExportOptions exportOptions;

        private System.Windows.Forms.ComboBox ExportList;
        private System.Windows.Forms.Label Format;
        private System.Windows.Forms.Label Destination;
        private System.Windows.Forms.TextBox ExportPathText;
        private System.Windows.Forms.Button Browse;
        private System.Windows.Forms.Button Cancel;
        private System.Windows.Forms.Button OK;
        /// <summary>
        /// Starts true; ExportSelection sets it on every OK click and ExportCompletion reads it
        /// right after.
        /// </summary>
        private bool selectedNoFormat = true;

        /// <summary>
        /// No controls are built here. The entry point chosen by the caller decides which
        /// Initialize method runs, so the form's layout exists only after one of them.
        /// </summary>
        public Form1()
        {

        }

        /// <summary>
        /// Stores the title for Form1_Load, builds the viewer layout, and blocks in ShowDialog
        /// until the window is closed. The result is always true.
        /// </summary>
        public bool PreviewCrystalReport(string Title)
        {
            RptTitle = Title;
            InitializePrintPreviewComponent();
            this.ShowDialog();
            return true;

        }
        /// <summary>
        /// Clears exportPath so that format changes made before Browse leave the path box alone. It
        /// then builds the dialog and blocks until it closes, returning true whatever happened
        /// inside.
        /// </summary>
        public bool ExportCrystalReport(bool noUse)
        {
            exportPath = "";
            InitializeExportComponent();
            this.ShowDialog();
            return true;
        }

        /// <summary>
        /// Prints without showing any window. Errors are reported in a message box inside
        /// InitializePrintComponent, so the result is true even when printing fails.
        /// </summary>
        public bool PrintCrystalReport(bool noUse)
        {
            InitializePrintComponent();
            return true;
        }

        /// <summary>
        /// Creates a new ReportDocument on every call, replacing any earlier one, and loads the
        /// template file at the given path. Nothing here catches an exception from Load, so a load
        /// failure reaches the caller and true is returned only after a successful load.
        /// </summary>
        public bool OpenCrystalTemplate(string reportPath)
        {
            crReportDocument = new CrystalDecisions.CrystalReports.Engine.ReportDocument();

            ReportName = reportPath;
            crReportDocument.Load(ReportName);
            return true;
        }
        /// <summary>
        /// this function will get the total of tables in the report
        /// </summary>
        public int GetTables(bool noUse)
        {
            // Counts the tables by enumerating them; a report without tables gives 0.
            int totalTable = 0;

            crTables = crReportDocument.Database.Tables;

            foreach (CrystalDecisions.CrystalReports.Engine.Table crTable in crTables)
            {
                totalTable++;
            }

            return totalTable;
        }

        public string GetTableName(int index)
        {
            // The index is zero-based in enumeration order. With tables A and B, index 1 gives
            // "B", while index 2 or a negative index gives "".
            string tableLocation = "";
            int nCount = 0;
            crTables = crReportDocument.Database.Tables;
            foreach (CrystalDecisions.CrystalReports.Engine.Table crTable in crTables)
            {
                if (nCount == index)
                {
                    tableLocation = crTable.Name;
                    break;
                }
                nCount++;
            }
            return tableLocation;
        }


        /// <summary>
        /// Uses the same zero-based walk as GetTableName but returns the table's Location instead
        /// of its Name; an index out of range gives "".
        /// </summary>
        public string GetLocation(int index)
        {
            string tableLocation = "";
            int nCount = 0;
            crTables = crReportDocument.Database.Tables;
            foreach (CrystalDecisions.CrystalReports.Engine.Table crTable in crTables)
            {
                if (nCount == index)
                {
                    tableLocation = crTable.Location;
                    break;
                }
                nCount++;
            }
            return tableLocation;
        }
        /// <summary>
        /// The name is compared with ==, so the match is exact and case-sensitive, and the first
        /// matching table wins. An unknown name gives 0, the same result as a table with no fields.
        /// </summary>
        public int GetFieldCount(String SrctableName)
        {
            int fieldCount = 0;

            crTables = crReportDocument.Database.Tables;
            String comTableName;
            FieldDefinitions crFields;

            foreach (CrystalDecisions.CrystalReports.Engine.Table crTable in crTables)
            {
                comTableName = crTable.Name;
                if (SrctableName == comTableName)
                {
                    crFields = crTable.Fields;
                    fieldCount = crFields.Count;
                    break;
                }
            }
            return fieldCount;
        }


        /// <summary>
        /// Finds the table by exact name, then the field by zero-based position, and returns ""
        /// when either is missing. If the index is past the fields of the first table with that
        /// name, the outer loop goes on to any later table with the same name.
        /// </summary>
        public string GetDatabaseFieldName(String SrcTableName, int nIndex)
        {
            string databaseFieldName = "";
            crTables = crReportDocument.Database.Tables;
            foreach (CrystalDecisions.CrystalReports.Engine.Table crTable in crTables)
            {
                string tableName = crTable.Name;
                if (SrcTableName == tableName)
                {
                    CrystalDecisions.CrystalReports.Engine.FieldDefinitions crFieldDefinitions = crTable.Fields;
                    int nCount = 0;
                    foreach (CrystalDecisions.CrystalReports.Engine.FieldDefinition crField in crFieldDefinitions)
                    {
                        if (nCount == nIndex)
                        {
                            // Returning from inside both loops makes the first hit final.
                            return crField.Name;
                        }
                        nCount++;
                    }
                }
            }
            return databaseFieldName;
        }

        /// <summary>
        /// Uses the same search as GetDatabaseFieldName and converts the match through
        /// GetFieldValueType. It returns -1 both when nothing matches and when the field's type
        /// code falls outside the kept set.
        /// </summary>
        public int GetDatabaseFieldType(String SrcTableName, int nIndex)
        {
            int returnValue = -1;
            crTables = crReportDocument.Database.Tables;

            foreach (CrystalDecisions.CrystalReports.Engine.Table crTable in crTables)
            {
                string tableName = crTable.Name;
                if (SrcTableName == tableName)
                {
                    CrystalDecisions.CrystalReports.Engine.FieldDefinitions crFieldDefinitions = crTable.Fields;
                    int nCount = 0;
                    foreach (CrystalDecisions.CrystalReports.Engine.FieldDefinition crField in crFieldDefinitions)
                    {
                        if (nCount == nIndex)
                        {
                            return GetFieldValueType(crField.ValueType);
                        }
                        nCount++;
                    }
                }
            }
            return returnValue;
        }

        /// <summary>
        /// Returns the field's NumberOfBytes, or -1 when no table and field match.
        /// </summary>
        public int GetDatabaseFieldBytes(String SrcTableName, int nIndex)
        {
            int returnValue = -1;
            crTables = crReportDocument.Database.Tables;

            foreach (CrystalDecisions.CrystalReports.Engine.Table crTable in crTables)
            {
                string tableName = crTable.Name;
                if (SrcTableName == tableName)
                {
                    CrystalDecisions.CrystalReports.Engine.FieldDefinitions crFieldDefinitions = crTable.Fields;
                    int nCount = 0;
                    foreach (CrystalDecisions.CrystalReports.Engine.FieldDefinition crField in crFieldDefinitions)
                    {
                        if (nCount == nIndex)
                        {
                            return crField.NumberOfBytes;
                        }
                        nCount++;
                    }
                }
            }
            return returnValue;
        }
        /// <summary>
        /// Casts the enum to its underlying int, so the result is either that int or -1. For
        /// example, code 7 gives 7 and code 17 gives -1.
        /// </summary>
        private int GetFieldValueType(CrystalDecisions.Shared.FieldValueType valueType)
        {
            int returnValue = -1;
            int typeCode = (int)valueType;

            // Known field types map to their own code; types 16 to 19 and anything unknown stay -1.
            if ((typeCode >= 0 && typeCode <= 15) || (typeCode >= 20 && typeCode <= 24) || typeCode == 250 || typeCode == 255)
            {
                returnValue = typeCode;
            }
            return returnValue;
        }
        /// <summary>
        /// Must follow OpenCrystalTemplate. The same string is used as both database name and
        /// server name, and the resulting connection info is pushed onto every table. It returns
        /// true, and any exception from applying logon info is not caught here.
        /// </summary>
        public bool ConfigureCrystalReports(string DatabaseName, string UserID, string Passwd)
        {
            crConnectionInfo = new CrystalDecisions.Shared.ConnectionInfo();
            crConnectionInfo.DatabaseName = DatabaseName;
            crConnectionInfo.UserID = UserID;
            crConnectionInfo.Password = Passwd;
            crConnectionInfo.ServerName = DatabaseName;

            this.SetDBLogonForReport();
            return true;
        }

        /// <summary>
        /// For each table, this takes the table's current TableLogOnInfo, replaces only its
        /// ConnectionInfo so the other settings stay, and hands it back with ApplyLogOnInfo. Every
        /// table ends up sharing the one crConnectionInfo object.
        /// </summary>
        private void SetDBLogonForReport()
        {

            CrystalDecisions.CrystalReports.Engine.Tables tables = crReportDocument.Database.Tables;


            foreach (CrystalDecisions.CrystalReports.Engine.Table table in tables)
            {
                CrystalDecisions.Shared.TableLogOnInfo tableLogonInfo = table.LogOnInfo;
                tableLogonInfo.ConnectionInfo = crConnectionInfo;
                table.ApplyLogOnInfo(tableLogonInfo);


            }
        }
        /// <summary>
        /// Builds the preview layout, a single viewer filling the window, and hooks Form1_Load so
        /// the report is bound only while the dialog is being shown. Layout is suspended during
        /// setup so the controls are arranged once, at ResumeLayout.
        /// </summary>
        private void InitializePrintPreviewComponent()
        {

            // Create a Report Viewer object
            crystalReportViewer = new CrystalDecisions.Windows.Forms.CrystalReportViewer();
            this.SuspendLayout();

            //
            // crystalReportViewer
            //
            this.crystalReportViewer.ActiveViewIndex = -1;
            this.crystalReportViewer.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            // Docking to Fill makes the viewer follow the 1205 by 772 client size set below, so
            // the Size given here does not last.
            this.crystalReportViewer.Dock = System.Windows.Forms.DockStyle.Fill;
            this.crystalReportViewer.Location = new System.Drawing.Point(0, 0);
            this.crystalReportViewer.Name = "crystalReportViewer";
            this.crystalReportViewer.SelectionFormula = "";
            this.crystalReportViewer.Size = new System.Drawing.Size(292, 273);
            this.crystalReportViewer.DisplayGroupTree = false; // Always hide the group tree
            this.crystalReportViewer.TabIndex = 0;
            this.crystalReportViewer.ViewTimeSelectionFormula = "";
            this.crystalReportViewer.Load += new System.EventHandler(this.crystalReportViewer_Load);
            //
            // Form1
            //
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            // This is the size of the preview window's client area, which the docked viewer fills.
            this.ClientSize = new System.Drawing.Size(1205, 772);
            // Center on the parent window
            this.StartPosition = FormStartPosition.CenterParent;
            this.Controls.Add(this.crystalReportViewer);
            this.Name = "Form1";
            // Form1_Load runs inside ShowDialog, after PreviewCrystalReport has stored RptTitle.
            this.Load += new System.EventHandler(this.Form1_Load);
            this.ResumeLayout(false);

        }
        /// <summary>
        /// Runs as the preview dialog opens. SetCurrentValuesForParameterFields consumes
        /// m_parameters, so the defaults must be gathered just before it. The document is then
        /// refreshed and bound to the viewer, which renders it.
        /// </summary>
        private void Form1_Load(object sender, System.EventArgs e)
        {
            this.Text = RptTitle;

            m_parameters = GetDefaultValuesFromParameterFields();
            SetCurrentValuesForParameterFields();
            crReportDocument.Refresh();
            crystalReportViewer.ReportSource = crReportDocument;

        }

        /// <summary>
        /// Runs as the export dialog opens. The parameter defaults gathered here are applied only
        /// when OK reaches ExportCompletion. Because ExportCrystalReport cleared exportPath, any
        /// text change raised while the list fills returns early in exportTypesList_TextChanged.
        /// </summary>
        private void ExportForm1_Load(object sender, System.EventArgs e)
        {
            // Fills the drop-down list with the export types that are
            // supported.
            this.ExportList.DataSource = Enum.GetValues(typeof(CrystalDecisions.Shared.ExportFormatType));

            m_parameters = GetDefaultValuesFromParameterFields();
            crReportDocument.Refresh();
        }

        /// <summary>
        /// This handler is hooked by the preview setup and has an empty body.
        /// </summary>
        private void crystalReportViewer_Load(object sender, System.EventArgs e)
        {

        }

        /// <summary>
        /// When disposing explicitly, this releases the container's components, then lets the base
        /// form release its controls and window.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        /// <summary>
        /// Builds a new string by reading the input from its last character to its first, so "ab.c"
        /// gives "c.ba" and "" gives "". A null input fails at Length. ExportSetup and
        /// exportTypesList_TextChanged use it so that IndexOf finds the last occurrence of a
        /// character.
        /// </summary>
        public string Reverse(string inputString)
        {
            char[] retChar = new char[inputString.Length];
            char[] tmpChar = inputString.ToCharArray();
            int i = inputString.Length - 1;
            int j = 0;

            while (i >= 0)
            {
                retChar[j++] = tmpChar[i];
                i--;
            }

            return new string(retChar);
        }
        /// <summary>
        /// Splits exportPath at its last directory separator and creates fresh export option objects. It must
        /// run before ExportSelection, whose Configure methods write into these objects and read
        /// the split parts.
        /// </summary>
        private void ExportSetup()
        {
            string ReversedPath;
            int locateFileNameStart;

            // ExportPath is a string containing the file path of the file
            // to be exported.
            ReversedPath = Reverse(exportPath);
            // Searching the reversed string finds the last directory separator ("\" on Windows, "/"
            // on Unix). Example: "C:\out\rep.pdf" reversed has "\" at 7, so 14 - 7 = 7 characters give
            // baseDirExportPath "C:\out\", with its trailing separator, and baseDirFileName "rep.pdf".
            // A path with no separator gives -1 and Substring throws.
            locateFileNameStart = ReversedPath.IndexOf(Path.DirectorySeparatorChar);

            // Separate the file name from the base directory of the file.
            exportPath = Reverse(ReversedPath);
            baseDirExportPath = exportPath.Substring(0, (ReversedPath.Length - (locateFileNameStart)));
            // Get the file name from the path.
            baseDirFileName = exportPath.Substring(baseDirExportPath.Length);

            // CreateDirectory also creates any missing parent folders, so the target folder exists
            // before Export writes into it.
            if (!Directory.Exists(baseDirExportPath))
            {
                Directory.CreateDirectory(baseDirExportPath);
            }

            // Fresh objects on each OK click keep settings from an earlier attempt from carrying
            // over. FormatOptions is cleared explicitly, and only the HTML and CSV configure
            // methods set it again.
            diskFileDestinationOptions = new CrystalDecisions.Shared.DiskFileDestinationOptions();
            exportOptions = new CrystalDecisions.Shared.ExportOptions();
            exportOptions.ExportDestinationType = CrystalDecisions.Shared.ExportDestinationType.DiskFile;
            exportOptions.FormatOptions = null;

        }
        /// <summary>
        /// Turns the list's SelectedIndex into an ExportFormatType by casting, so it relies on each
        /// item's position in the list equalling its numeric enum value. Each case calls one
        /// Configure method that writes into the objects created by ExportSetup, which therefore
        /// must run first. An index of -1, or a value with no case, falls to default.
        /// </summary>
        private void ExportSelection()
        {
            switch ((CrystalDecisions.Shared.ExportFormatType)this.ExportList.SelectedIndex)
            {
                // NoFormat configures nothing; ExportCompletion then shows the message and the
                // dialog stays open.
                case CrystalDecisions.Shared.ExportFormatType.NoFormat:
                    selectedNoFormat = true;
                    break;

                case CrystalDecisions.Shared.ExportFormatType.CrystalReport:
                    this.ConfigureExportToRpt();
                    selectedNoFormat = false;
                    break;

                case CrystalDecisions.Shared.ExportFormatType.RichText:
                    this.ConfigureExportToRtf();
                    selectedNoFormat = false;
                    break;

                case CrystalDecisions.Shared.ExportFormatType.WordForWindows:
                    this.ConfigureExportToDoc();
                    selectedNoFormat = false;
                    break;

                case CrystalDecisions.Shared.ExportFormatType.Excel:
                    this.ConfigureExportToXls();
                    selectedNoFormat = false;
                    break;

                case CrystalDecisions.Shared.ExportFormatType.PortableDocFormat:
                    this.ConfigureExportToPdf();
                    selectedNoFormat = false;
                    break;

                case CrystalDecisions.Shared.ExportFormatType.HTML32:
                    this.ConfigureExportToHtml32();
                    selectedNoFormat = false;
                    break;

                case CrystalDecisions.Shared.ExportFormatType.HTML40:
                    this.ConfigureExportToHtml40();
                    selectedNoFormat = false;
                    break;

                case CrystalDecisions.Shared.ExportFormatType.ExcelRecord:
                    this.ConfigureExportToXlsRecord();
                    selectedNoFormat = false;
                    break;

                case CrystalDecisions.Shared.ExportFormatType.Text:
                    this.ConfigureExportToText();
                    selectedNoFormat = false;
                    break;

                case CrystalDecisions.Shared.ExportFormatType.CharacterSeparatedValues:
                    this.ConfigureExportToCharSepValues();
                    selectedNoFormat = false;
                    break;

                case CrystalDecisions.Shared.ExportFormatType.TabSeperatedText:
                    this.ConfigureExportToTabSepText();
                    selectedNoFormat = false;
                    break;

                case CrystalDecisions.Shared.ExportFormatType.EditableRTF:
                    this.ConfigureExportToEditableRTF();
                    selectedNoFormat = false;
                    break;

                case CrystalDecisions.Shared.ExportFormatType.Xml:
                    this.ConfigureExportToXML();
                    selectedNoFormat = false;
                    break;

                default:
                    selectedNoFormat = true;
                    break;
            }

        }
        /// <summary>
        /// For NoFormat or an unmapped format only the message is shown, and the dialog stays open
        /// for another choice. Otherwise the form is disposed after the export attempt, whether or
        /// not Export threw; a failure is shown in a message box first.
        /// </summary>
        private void ExportCompletion()
        {
            // Shows the not-supported message when ExportSelection picked NoFormat or an unmapped
            // value.
            if (selectedNoFormat)
                MessageBox.Show(FORMAT_NOT_SUPPORTED);
            else
            {
                // Consumes the m_parameters filled in ExportForm1_Load, so the parameter values
                // are in place before the export runs.
                SetCurrentValuesForParameterFields();
                try
                {
                    // The viewer created in InitializeExportComponent is given the document and
                    // refreshed before Export writes the file that exportOptions describes.
                    crystalReportViewer.ReportSource = crReportDocument;
                    crystalReportViewer.RefreshReport();
                    crReportDocument.Export(exportOptions);

                    System.Windows.Forms.MessageBox.Show("Export completed successfully");
                }

                catch (System.Exception ex)
                {
                    MessageBox.Show(ex.ToString());
                }

                // Disposing the form closes the modal dialog and lets ShowDialog in
                // ExportCrystalReport return.
                this.Dispose();
            }

            selectedNoFormat = false;
        }
        /// <summary>
        /// Collects one default value a parameter field, in field order, as strings in one list:
        /// the field's first discrete default, or an empty string for a field without one. Range
        /// defaults are skipped.
        /// </summary>
        private System.Collections.ArrayList GetDefaultValuesFromParameterFields()
        {
            //iterate through all of the report's parameter fields
            CrystalDecisions.Shared.ParameterFields paramFields = crReportDocument.ParameterFields;
            // The definitions are fetched once, and each ParameterField is matched to its
            // definition by name.
            CrystalDecisions.CrystalReports.Engine.ParameterFieldDefinitions paramFieldDefinitions = crReportDocument.DataDefinition.ParameterFields;

            System.Collections.ArrayList paramValues = new System.Collections.ArrayList();

            foreach (CrystalDecisions.Shared.ParameterField paramField in paramFields)
            {
                //get the ParameterFieldDefinition that corresponds to the current ParameterField
                CrystalDecisions.CrystalReports.Engine.ParameterFieldDefinition paramFieldDefinition = paramFieldDefinitions[paramField.Name];

                //iterate through all of the parameterFieldDefinition's default values (if it has any, that is)
                CrystalDecisions.Shared.ParameterValues defaultParamValues = paramFieldDefinition.DefaultValues;

                // One value a field, as SetCurrentValuesForParameterFields applies them by position.
                int fieldStart = paramValues.Count;
                foreach (CrystalDecisions.Shared.ParameterValue defaultParamValue in defaultParamValues)
                {
                    //we want a discrete value, not a range.
                    if (!defaultParamValue.IsRange)
                    {
                        // The cast holds because a value with IsRange false is discrete. Its Value
                        // is stored as a string, so a number 42 becomes "42".
                        CrystalDecisions.Shared.ParameterDiscreteValue defaultParamDiscreteValue = (CrystalDecisions.Shared.ParameterDiscreteValue)defaultParamValue;
                        paramValues.Add(defaultParamDiscreteValue.Value.ToString());
                        // The break keeps only the first discrete default.
                        break;
                    }
                }
                // Adds a placeholder when no discrete default was found. DBNull.Value.ToString()
                // yields an empty string, so every field keeps its position. For example, A with
                // no defaults and B with "x" give ["", "x"].
                if (paramValues.Count == fieldStart)
                    paramValues.Add(DBNull.Value.ToString());

            }

            return paramValues;
        }

        /// <summary>
        /// Applies m_parameters to the report's parameter fields strictly by position, one value
        /// per field, removing each value as it is used. m_parameters must be filled first; every
        /// caller assigns it just before. GetDefaultValuesFromParameterFields gives one value a
        /// field: fields A with defaults "1" and "2" and B with "x" give A = "1" and B = "x".
        /// </summary>
        private void SetCurrentValuesForParameterFields()
        {
            // Fields are visited in the same order GetDefaultValuesFromParameterFields used, which
            // lets the positions line up.
            CrystalDecisions.Shared.ParameterFields paramFields = crReportDocument.ParameterFields;

            //set the current value of each of the report's parameter fields
            foreach (CrystalDecisions.Shared.ParameterField paramField in paramFields)
            {
                // The definition is looked up by name for each field, and ApplyCurrentValues on it
                // sets the current value.
                CrystalDecisions.CrystalReports.Engine.ParameterFieldDefinitions paramFieldDefinitions = crReportDocument.DataDefinition.ParameterFields;
                CrystalDecisions.CrystalReports.Engine.ParameterFieldDefinition paramFieldDefinition = paramFieldDefinitions[paramField.Name];

                // Add values in the order supplied by the user, and the order given in the parameters template.
                if (m_parameters.Count > 0)
                {
                    // Add one parameter at a time and remove it from ArrayList.
                    ArrayList tempArrayList = m_parameters.GetRange(0, 1);
                    // GetRange(0, 1) gives a one-element list, so this loop body runs once, with
                    // the front value.
                    foreach (Object nextParam in tempArrayList)
                    {
                        CrystalDecisions.Shared.ParameterValues currentValues = new CrystalDecisions.Shared.ParameterValues();
                        CrystalDecisions.Shared.ParameterDiscreteValue currentValue = new CrystalDecisions.Shared.ParameterDiscreteValue();

                        // The value is applied as a string, whatever type the parameter declares.
                        currentValue.Value = nextParam.ToString();
                        currentValues.Add(currentValue);                        
                        // ApplyCurrentValues replaces the field's current values with this
                        // one-element collection.
                        paramFieldDefinition.ApplyCurrentValues(currentValues);
                    }
                    // Removing the front value moves the next one forward for the next field.
                    // After all fields are done the list can be empty, and a further call would
                    // then apply blanks unless the list is refilled first.
                    m_parameters.RemoveAt(0);
                }
                else
                {
                    // If the number of parameters given are less than those in the report template, leave the extra values blank.
                    CrystalDecisions.Shared.ParameterValues currentValues = new CrystalDecisions.Shared.ParameterValues();
                    CrystalDecisions.Shared.ParameterDiscreteValue currentValue = new CrystalDecisions.Shared.ParameterDiscreteValue();

                    // DBNull.Value.ToString() is an empty string, so each field without a supplied
                    // value gets an empty discrete value.
                    currentValue.Value = DBNull.Value.ToString();
                    currentValues.Add(currentValue);                   
                    paramFieldDefinition.ApplyCurrentValues(currentValues);
                }
            }

        }
        /// <summary>
        /// Each Configure method sets the format type and points the disk destination at the full
        /// exportPath, relying on ExportSetup having created both option objects.
        /// </summary>
        private void ConfigureExportToRpt()
        {
            this.exportOptions.ExportFormatType = ExportFormatType.CrystalReport;

            this.diskFileDestinationOptions.DiskFileName = exportPath;
            this.exportOptions.DestinationOptions = this.diskFileDestinationOptions;
        }

        private void ConfigureExportToRtf()
        {
            this.exportOptions.ExportFormatType = ExportFormatType.RichText;

            this.diskFileDestinationOptions.DiskFileName = exportPath;
            this.exportOptions.DestinationOptions = this.diskFileDestinationOptions;

        }
        private void ConfigureExportToDoc()
        {
            this.exportOptions.ExportFormatType = ExportFormatType.WordForWindows;

            this.diskFileDestinationOptions.DiskFileName = exportPath;
            this.exportOptions.DestinationOptions = this.diskFileDestinationOptions;
        }
        private void ConfigureExportToXls()
        {
            this.exportOptions.ExportFormatType = ExportFormatType.Excel;

            this.diskFileDestinationOptions.DiskFileName = exportPath;
            this.exportOptions.DestinationOptions = this.diskFileDestinationOptions;

        }

        private void ConfigureExportToPdf()
        {
            this.exportOptions.ExportFormatType = ExportFormatType.PortableDocFormat;

            this.diskFileDestinationOptions.DiskFileName = exportPath;
            this.exportOptions.DestinationOptions = this.diskFileDestinationOptions;
        }
        /// <summary>
        /// No DestinationOptions is set here; the output location comes from the base folder and
        /// file name. For example, "C:\out\rep.htm" gives the folder "C:\out\Html32Folder" and the
        /// file name "rep.htm".
        /// </summary>
        private void ConfigureExportToHtml32()
        {
            CrystalDecisions.Shared.HTMLFormatOptions HTMLFormatOptions = new CrystalDecisions.Shared.HTMLFormatOptions();

            this.exportOptions.ExportFormatType = ExportFormatType.HTML32;

            // Since baseDirExportPath ends with a separator, appending the name makes a subfolder
            // inside the chosen directory.
            HTMLFormatOptions.HTMLBaseFolderName = baseDirExportPath + "Html32Folder";
            HTMLFormatOptions.HTMLFileName = baseDirFileName;
            // Exports one single page with no page navigator.
            HTMLFormatOptions.HTMLEnableSeparatedPages = false;
            HTMLFormatOptions.HTMLHasPageNavigator = false;

            this.exportOptions.FormatOptions = HTMLFormatOptions;

        }

        /// <summary>
        /// Works like the HTML32 setup but uses the subfolder Html40Folder and writes separate
        /// pages with a navigator, limited to pages 1 to 3.
        /// </summary>
        private void ConfigureExportToHtml40()
        {
            CrystalDecisions.Shared.HTMLFormatOptions HTMLFormatOptions = new CrystalDecisions.Shared.HTMLFormatOptions();

            this.exportOptions.ExportFormatType = ExportFormatType.HTML40;

            HTMLFormatOptions.HTMLBaseFolderName = baseDirExportPath + "Html40Folder";
            HTMLFormatOptions.HTMLFileName = baseDirFileName;
            HTMLFormatOptions.HTMLEnableSeparatedPages = true;
            HTMLFormatOptions.HTMLHasPageNavigator = true;
            // Display pages 1 to 3.  This can only be used if HTMLEnableSeparatedPages = true.
            HTMLFormatOptions.FirstPageNumber = 1;
            HTMLFormatOptions.LastPageNumber = 3;

            this.exportOptions.FormatOptions = HTMLFormatOptions;
        }

        private void ConfigureExportToXlsRecord()
        {
            this.exportOptions.ExportFormatType = ExportFormatType.ExcelRecord;

            this.diskFileDestinationOptions.DiskFileName = exportPath;
            this.exportOptions.DestinationOptions = this.diskFileDestinationOptions;
        }
        private void ConfigureExportToText()
        {
            this.exportOptions.ExportFormatType = ExportFormatType.Text;

            this.diskFileDestinationOptions.DiskFileName = exportPath;
            this.exportOptions.DestinationOptions = this.diskFileDestinationOptions;
        }

        /// <summary>
        /// Unlike HTML, CSV sets both the format options and the disk destination.
        /// </summary>
        private void ConfigureExportToCharSepValues()
        {
            CrystalDecisions.Shared.CharacterSeparatedValuesFormatOptions CSVFormatOptions = new CrystalDecisions.Shared.CharacterSeparatedValuesFormatOptions();

            this.exportOptions.ExportFormatType = ExportFormatType.CharacterSeparatedValues;
            // Uses standard CSV mode, with report sections exported rather than left out.
            CSVFormatOptions.ExportMode = CsvExportMode.Standard;
            CSVFormatOptions.ReportSectionsOption = CsvExportSectionsOption.Export;

            this.exportOptions.FormatOptions = CSVFormatOptions;

            this.diskFileDestinationOptions.DiskFileName = exportPath;
            this.exportOptions.DestinationOptions = this.diskFileDestinationOptions;
        }

        private void ConfigureExportToTabSepText()
        {
            this.exportOptions.ExportFormatType = ExportFormatType.TabSeperatedText;

            this.diskFileDestinationOptions.DiskFileName = exportPath;
            this.exportOptions.DestinationOptions = this.diskFileDestinationOptions;

        }

        private void ConfigureExportToEditableRTF()
        {
            this.exportOptions.ExportFormatType = ExportFormatType.EditableRTF;

            this.diskFileDestinationOptions.DiskFileName = exportPath;
            this.exportOptions.DestinationOptions = this.diskFileDestinationOptions;
        }

        private void ConfigureExportToXML()
        {
            this.exportOptions.ExportFormatType = ExportFormatType.Xml;

            this.diskFileDestinationOptions.DiskFileName = exportPath;
            this.exportOptions.DestinationOptions = this.diskFileDestinationOptions;
        }

        /// <summary>
        /// An empty path box means Browse never completed, so a message is shown and the dialog
        /// stays open. Otherwise the three steps run in a fixed order: setup splits the path and
        /// creates the option objects, selection writes the format into them, and completion
        /// exports.
        /// </summary>
        private void OK_Click(object sender, System.EventArgs e)
        {
            if (ExportPathText.Text == "")
            {
                System.Windows.Forms.MessageBox.Show("No input path has been specified. Click Browse to select the path for saving Crystal Report.");
                return;
            }

            ExportSetup();
            ExportSelection();
            ExportCompletion();
        }

        /// <summary>
        /// Closes the dialog without exporting; ShowDialog in the entry point then returns.
        /// </summary>
        private void Cancel_Click(object sender, System.EventArgs e)
        {
            this.Dispose();

        }

        /// <summary>
        /// Opens a save dialog with its filter preselected from the current format. Cancelling
        /// leaves the path and the format unchanged.
        /// </summary>
        private void Browse_Click(object sender, System.EventArgs e)
        {

            SaveFileDialog saveFileDialog = new SaveFileDialog();
            // There are 13 filters at 1-based positions. GetFilterIndex and GetFilterString map
            // format names to these positions, so reordering the filters means updating both
            // methods.
            saveFileDialog.Filter = "Adobe Acrobat (PDF)|*.pdf|Crystal Reports (RPT)|*.rpt|HTML 3.2|*.htm|HTML 4.0|*.htm|Microsoft Excel 97-2003 (XLS)|*.xls|Microsoft Excel 97-2003 - Data Only (XLS)|*.xls|Microsoft Word (DOC)|*.doc|Microsoft Word - Editable (RTF)|*.rtf|Rich Text Format (RTF)|*.rtf|Separated Values (CSV)|*.csv|Tab Separated Text (TTX)|*.txt|Text (TXT)|*.txt|XML|*.xml";

            saveFileDialog.InitialDirectory = "\\My Documents";
            // For example, when the list shows "Excel" the dialog opens on filter 5.
            saveFileDialog.FilterIndex = GetFilterIndex(ExportList.Text);
            if (DialogResult.OK == saveFileDialog.ShowDialog())
            {
                this.ExportPathText.Text = saveFileDialog.FileName;
                // Setting ExportList.Text may raise TextChanged, which rewrites the box from
                // exportPath, so exportPath must hold the picked file first.
                exportPath = saveFileDialog.FileName;
                // Setting Text on a DropDownList selects the matching item, so the filter the user
                // ends on decides the format. Filter 1, for example, selects "PortableDocFormat",
                // and the text-changed handler then rewrites the file extension.
                this.ExportList.Text = GetFilterString(saveFileDialog.FilterIndex);
            }
        }

        /// <summary>
        /// Returns the 1-based filter position for a format name; NoFormat and unknown text give 0.
        /// </summary>
        private int GetFilterIndex(string filterText)
        {

            if (filterText.CompareTo("NoFormat") == 0) return (0);
            if (filterText.CompareTo("CrystalReport") == 0) return (2);
            if (filterText.CompareTo("RichText") == 0) return (9);
            if (filterText.CompareTo("WordForWindows") == 0) return (7);
            if (filterText.CompareTo("Excel") == 0) return (5);
            if (filterText.CompareTo("PortableDocFormat") == 0) return (1);
            if (filterText.CompareTo("HTML32") == 0) return (3);
            if (filterText.CompareTo("HTML40") == 0) return (4);
            if (filterText.CompareTo("ExcelRecord") == 0) return (6);
            if (filterText.CompareTo("Text") == 0) return (12);
            if (filterText.CompareTo("CharacterSeparatedValues") == 0) return (10);
            if (filterText.CompareTo("TabSeperatedText") == 0) return (11);
            if (filterText.CompareTo("EditableRTF") == 0) return (8);
            if (filterText.CompareTo("Xml") == 0) return (13);

            return (0);
        }

        /// <summary>
        /// Returns an extension without its dot, which exportTypesList_TextChanged appends after
        /// the dot it keeps. HTML32 and HTML40 share "htm", Excel and ExcelRecord share "xls", and
        /// Text and TabSeperatedText share "txt"; NoFormat and unknown text give "".
        /// </summary>
        private string GetFilterExtension(string filterText)
        {
            if (filterText.CompareTo("NoFormat") == 0) return ("");
            if (filterText.CompareTo("CrystalReport") == 0) return ("rpt");
            if (filterText.CompareTo("RichText") == 0) return ("rtf");
            if (filterText.CompareTo("WordForWindows") == 0) return ("doc");
            if (filterText.CompareTo("Excel") == 0) return ("xls");
            if (filterText.CompareTo("PortableDocFormat") == 0) return ("pdf");
            if (filterText.CompareTo("HTML32") == 0) return ("htm");
            if (filterText.CompareTo("HTML40") == 0) return ("htm");
            if (filterText.CompareTo("ExcelRecord") == 0) return ("xls");
            if (filterText.CompareTo("Text") == 0) return ("txt");
            if (filterText.CompareTo("CharacterSeparatedValues") == 0) return ("csv");
            if (filterText.CompareTo("TabSeperatedText") == 0) return ("txt");
            if (filterText.CompareTo("EditableRTF") == 0) return ("rtf");
            if (filterText.CompareTo("Xml") == 0) return ("xml");

            return ("");
        }

        /// <summary>
        /// Inverse of GetFilterIndex for positions 1 to 13; 0 gives "NoFormat" and any other value
        /// gives "".
        /// </summary>
        private string GetFilterString(int index)
        {
            if (index == 0) return ("NoFormat");
            if (index == 2) return ("CrystalReport");
            if (index == 9) return ("RichText");
            if (index == 7) return ("WordForWindows");
            if (index == 5) return ("Excel");
            if (index == 1) return ("PortableDocFormat");
            if (index == 3) return ("HTML32");
            if (index == 4) return ("HTML40");
            if (index == 6) return ("ExcelRecord");
            if (index == 12) return ("Text");
            if (index == 10) return ("CharacterSeparatedValues");
            if (index == 11) return ("TabSeperatedText");
            if (index == 8) return ("EditableRTF");
            if (index == 13) return ("Xml");

            return ("");
        }
        private void exportTypesList_Click(object sender, System.EventArgs e)
        {

        }

        /// <summary>
        /// Replaces the extension of exportPath with the one for the selected format and writes the
        /// result to the path box.
        /// </summary>
        private void exportTypesList_TextChanged(object sender, System.EventArgs e)
        {
            string fileExtension = GetFilterExtension(this.ExportList.Text);

            // Before Browse completes, exportPath is "" and there is nothing to rewrite.
            if (exportPath.CompareTo("") == 0)
                return;

            string ReversedPath = Reverse(exportPath);
            // Searching the reversed path finds the last "." in the original.
            int locateFileNameStart = ReversedPath.IndexOf(".");

            exportPath = Reverse(ReversedPath);
            // The substring keeps everything up to and including that dot. For "C:\out\rep.pdf"
            // (14 characters), the reversed dot is at 3, so 14 - 3 = 11 characters give
            // "C:\out\rep.", and "xls" makes "C:\out\rep.xls". A path with no "." gives -1, a
            // length of 15, and Substring throws.
            string tempPath = exportPath.Substring(0, (ReversedPath.Length - (locateFileNameStart)));
            this.ExportPathText.Text = tempPath + fileExtension;
            // After this line the field and the path box hold the same string.
            exportPath = this.ExportPathText.Text;

        }

        /// <summary>
        /// Builds the export dialog. The viewer created here is what ExportCompletion later hands
        /// the report to; the visible controls are the format list, two labels, the path box and
        /// three buttons.
        /// </summary>
        private void InitializeExportComponent()
        {
            this.crystalReportViewer = new CrystalDecisions.Windows.Forms.CrystalReportViewer();
            this.ExportList = new System.Windows.Forms.ComboBox();
            this.OK = new System.Windows.Forms.Button();
            this.Cancel = new System.Windows.Forms.Button();
            this.Format = new System.Windows.Forms.Label();
            this.Destination = new System.Windows.Forms.Label();
            this.ExportPathText = new System.Windows.Forms.TextBox();
            this.Browse = new System.Windows.Forms.Button();
            this.SuspendLayout();

            // The dialog has a fixed size and is centered over its parent.
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.StartPosition = FormStartPosition.CenterParent;
            //
            // ExportList
            //
            this.ExportList.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.ExportList.FormattingEnabled = true;
            this.ExportList.Location = new System.Drawing.Point(12, 30);
            this.ExportList.Name = "ExportList";
            this.ExportList.Size = new System.Drawing.Size(247, 21);
            this.ExportList.TabIndex = 0;
            this.ExportList.Click += new System.EventHandler(this.exportTypesList_Click);
            this.ExportList.TextChanged += new System.EventHandler(this.exportTypesList_TextChanged);
            // Mono's drop-down list raises no TextChanged when its selection changes; the swap is
            // idempotent, so running it on both events is harmless where both are raised.
            this.ExportList.SelectedIndexChanged += new System.EventHandler(this.exportTypesList_TextChanged);
            //
            // OK
            //
            this.OK.Location = new System.Drawing.Point(346, 28);
            this.OK.Name = "OK";
            this.OK.Size = new System.Drawing.Size(75, 23);
            this.OK.TabIndex = 1;
            this.OK.Text = "OK";
            this.OK.UseVisualStyleBackColor = true;
            this.OK.Click += new System.EventHandler(this.OK_Click);
            //
            // Cancel
            //
            this.Cancel.Location = new System.Drawing.Point(346, 63);
            this.Cancel.Name = "Cancel";
            this.Cancel.Size = new System.Drawing.Size(75, 23);
            this.Cancel.TabIndex = 2;
            this.Cancel.Text = "Cancel";
            this.Cancel.UseVisualStyleBackColor = true;
            this.Cancel.Click += new System.EventHandler(this.Cancel_Click);
            //
            // Format
            //
            this.Format.AutoSize = true;
            this.Format.Location = new System.Drawing.Point(9, 14);
            this.Format.Name = "Format";
            this.Format.Size = new System.Drawing.Size(42, 13);
            this.Format.TabIndex = 3;
            this.Format.Text = "Format:";
            //
            // Destination
            //
            this.Destination.AutoSize = true;
            this.Destination.Location = new System.Drawing.Point(9, 63);
            this.Destination.Name = "Destination";
            this.Destination.Size = new System.Drawing.Size(63, 13);
            this.Destination.TabIndex = 4;
            this.Destination.Text = "Destination:";
            //
            // ExportPathText
            //
            this.ExportPathText.Location = new System.Drawing.Point(12, 82);
            this.ExportPathText.Name = "ExportPathText";
            this.ExportPathText.Size = new System.Drawing.Size(247, 20);
            this.ExportPathText.TabIndex = 5;
            // The box is disabled, so the path can be set only through Browse, which keeps
            // exportPath in step.
            this.ExportPathText.Enabled = false;
            //
            // Browse
            //
            this.Browse.Location = new System.Drawing.Point(265, 82);
            this.Browse.Name = "Browse";
            this.Browse.Size = new System.Drawing.Size(26, 23);
            this.Browse.TabIndex = 6;
            this.Browse.Text = "...";
            this.Browse.UseVisualStyleBackColor = true;
            this.Browse.Click += new System.EventHandler(this.Browse_Click);

            this.ClientSize = new System.Drawing.Size(443, 142);
            this.Controls.Add(this.Browse);
            this.Controls.Add(this.ExportPathText);
            this.Controls.Add(this.Destination);
            this.Controls.Add(this.Format);
            this.Controls.Add(this.Cancel);
            this.Controls.Add(this.OK);
            this.Controls.Add(this.ExportList);
            this.Name = "Crystal Report";
            this.Text = "Export Crystal Report As";
            // ExportForm1_Load fills the format list when the dialog is first shown.
            this.Load += new System.EventHandler(this.ExportForm1_Load);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        /// <summary>
        /// Refreshes first, then gathers and applies the parameter defaults, then prints, so the
        /// printout uses the values just applied. PrintToPrinter is called for one copy,
        /// uncollated, with page bounds 0 and 0. Any exception is shown in a message box and not
        /// rethrown.
        /// </summary>
        private void InitializePrintComponent()
        {
            try
            {
                crReportDocument.Refresh();

                m_parameters = GetDefaultValuesFromParameterFields();
                SetCurrentValuesForParameterFields();

                crReportDocument.PrintToPrinter(1, false, 0, 0);
            }

            catch (Exception ex)
            {
                MessageBox.Show(ex.ToString());
            }
        }


    }
}
