// Stand-in for the report engine (CrystalDecisions.CrystalReports.Engine): only the types and
// members that CS_Base.Form1 calls. A report is a plain text definition file, one entry a line,
// fields separated by tabs or spaces (the last field of a line takes the rest of it):
//
//   title <report title>
//   table <name> <location>
//   field <name> <type code> <number of bytes>     (a field of the table above it)
//   parameter <name>
//   default <value>                                (a discrete default of the parameter above it)
//   range <start> <end>                            (a range default of the parameter above it)
//
// Lines that are empty or start with "#" are skipped. Export and PrintToPrinter give the report's
// plain rendering (Render): its title, tables, the parameters' current values and each table's
// logon server and user; there is no database, so there are no records.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Text;
using CrystalDecisions.Shared;

namespace CrystalDecisions.CrystalReports.Engine
{
    public class ReportDocument
    {
        private string mTitle = "";
        private readonly Database mDatabase = new Database();
        private readonly ParameterFields mParameterFields = new ParameterFields();
        private readonly DataDefinition mDataDefinition = new DataDefinition();

        public Database Database
        {
            get { return mDatabase; }
        }

        public ParameterFields ParameterFields
        {
            get { return mParameterFields; }
        }

        public DataDefinition DataDefinition
        {
            get { return mDataDefinition; }
        }

        public void Load(string filename)
        {
            Table table = null;
            ParameterFieldDefinition parameter = null;
            int number = 0;
            foreach (string raw in File.ReadAllLines(filename))
            {
                number++;
                string line = raw.Trim();
                if (line == "" || line.StartsWith("#"))
                    continue;
                string[] parts = line.Split(new[] { ' ', '\t' }, 2);
                string rest = parts.Length > 1 ? parts[1].Trim() : "";
                switch (parts[0])
                {
                    case "title":
                        mTitle = rest;
                        break;
                    case "table":
                        string[] t = Split(rest, 2, filename, number);
                        table = new Table(t[0], t[1]);
                        mDatabase.Tables.List.Add(table);
                        break;
                    case "field":
                        string[] f = Split(rest, 3, filename, number);
                        if (table == null)
                            throw new InvalidDataException(filename + ":" + number + ": field before any table");
                        table.Fields.List.Add(new FieldDefinition(f[0], (FieldValueType)int.Parse(f[1]), int.Parse(f[2])));
                        break;
                    case "parameter":
                        parameter = new ParameterFieldDefinition(rest);
                        mDataDefinition.ParameterFields.List.Add(parameter);
                        mParameterFields.Fields.Add(new ParameterField { Name = rest });
                        break;
                    case "default":
                    case "range":
                        if (parameter == null)
                            throw new InvalidDataException(filename + ":" + number + ": default before any parameter");
                        if (parts[0] == "default")
                            parameter.DefaultValues.Add(new ParameterDiscreteValue { Value = rest });
                        else
                        {
                            string[] r = Split(rest, 2, filename, number);
                            parameter.DefaultValues.Add(new ParameterRangeValue { StartValue = r[0], EndValue = r[1] });
                        }
                        break;
                    default:
                        throw new InvalidDataException(filename + ":" + number + ": unknown entry " + parts[0]);
                }
            }
        }

        private static string[] Split(string text, int count, string filename, int number)
        {
            string[] parts = text.Split(new[] { ' ', '\t' }, count, StringSplitOptions.RemoveEmptyEntries);
            if (parts.Length != count)
                throw new InvalidDataException(filename + ":" + number + ": " + count + " values expected");
            return parts;
        }

        /// <summary>There is no database behind the stand-in, so there is nothing to read again.</summary>
        public void Refresh()
        {
        }

        /// <summary>The report as plain text.</summary>
        public string Render()
        {
            StringBuilder text = new StringBuilder();
            text.AppendLine(mTitle);
            foreach (Table table in mDatabase.Tables.List)
            {
                text.AppendLine("Table " + table.Name + " (" + table.Location + ")");
                foreach (FieldDefinition field in table.Fields.List)
                    text.AppendLine("  " + field.Name + " type " + (int)field.ValueType + ", " + field.NumberOfBytes + " bytes");
                ConnectionInfo logon = table.LogOnInfo.ConnectionInfo;
                if (logon != null)
                    text.AppendLine("  Logon: server " + logon.ServerName + ", user " + logon.UserID);
            }
            foreach (ParameterFieldDefinition parameter in mDataDefinition.ParameterFields.List)
                text.AppendLine("Parameter " + parameter.Name + " = " + parameter.CurrentValues);
            return text.ToString();
        }

        /// <summary>Writes the rendering to the disk file, or for HTML into the HTML folder.</summary>
        public void Export(ExportOptions options)
        {
            string path;
            string body = Render();
            HTMLFormatOptions html = options.FormatOptions as HTMLFormatOptions;
            if (options.ExportFormatType == ExportFormatType.HTML32 || options.ExportFormatType == ExportFormatType.HTML40)
            {
                Directory.CreateDirectory(html.HTMLBaseFolderName);
                path = Path.Combine(html.HTMLBaseFolderName, html.HTMLFileName);
                body = "<html><body><pre>" + System.Net.WebUtility.HtmlEncode(body) + "</pre></body></html>\n";
            }
            else
            {
                path = ((DiskFileDestinationOptions)options.DestinationOptions).DiskFileName;
                body = "Format: " + options.ExportFormatType + Environment.NewLine + body;
            }
            File.WriteAllText(path, body);
        }

        /// <summary>There is no printer here: the rendering goes to standard output, once a copy.</summary>
        public void PrintToPrinter(int nCopies, bool collated, int startPageN, int endPageN)
        {
            // collated, startPageN and endPageN are ignored here, so every copy is the whole
            // rendering; the Crystal Reports engine uses them to collate the copies and limit the
            // printed page range.
            for (int i = 0; i < nCopies; i++)
                Console.Out.Write(Render());
            Console.Out.Flush();
        }
    }

    public class Database
    {
        private readonly Tables mTables = new Tables();

        public Tables Tables
        {
            get { return mTables; }
        }
    }

    public class Tables : IEnumerable
    {
        internal readonly List<Table> List = new List<Table>();

        public IEnumerator GetEnumerator()
        {
            return List.GetEnumerator();
        }
    }

    public class Table
    {
        private readonly FieldDefinitions mFields = new FieldDefinitions();
        private TableLogOnInfo mLogOnInfo = new TableLogOnInfo();

        internal Table(string name, string location)
        {
            Name = name;
            Location = location;
        }

        public string Name { get; private set; }

        public string Location { get; private set; }

        public FieldDefinitions Fields
        {
            get { return mFields; }
        }

        public TableLogOnInfo LogOnInfo
        {
            get { return new TableLogOnInfo { ConnectionInfo = mLogOnInfo.ConnectionInfo }; }
        }

        public void ApplyLogOnInfo(TableLogOnInfo logOnInfo)
        {
            mLogOnInfo = logOnInfo;
        }
    }

    public class FieldDefinitions : IEnumerable
    {
        internal readonly List<FieldDefinition> List = new List<FieldDefinition>();

        public int Count
        {
            get { return List.Count; }
        }

        public IEnumerator GetEnumerator()
        {
            return List.GetEnumerator();
        }
    }

    public class FieldDefinition
    {
        internal FieldDefinition(string name, FieldValueType valueType, int numberOfBytes)
        {
            Name = name;
            ValueType = valueType;
            NumberOfBytes = numberOfBytes;
        }

        public string Name { get; private set; }

        public FieldValueType ValueType { get; private set; }

        public int NumberOfBytes { get; private set; }
    }

    public class DataDefinition
    {
        private readonly ParameterFieldDefinitions mParameterFields = new ParameterFieldDefinitions();

        public ParameterFieldDefinitions ParameterFields
        {
            get { return mParameterFields; }
        }
    }

    public class ParameterFieldDefinitions
    {
        internal readonly List<ParameterFieldDefinition> List = new List<ParameterFieldDefinition>();

        public ParameterFieldDefinition this[string name]
        {
            get { return List.Find(p => p.Name == name); }
        }
    }

    public class ParameterFieldDefinition
    {
        private readonly ParameterValues mDefaultValues = new ParameterValues();

        internal ParameterFieldDefinition(string name)
        {
            Name = name;
            CurrentValues = new ParameterValues();
        }

        public string Name { get; private set; }

        public ParameterValues DefaultValues
        {
            get { return mDefaultValues; }
        }

        public ParameterValues CurrentValues { get; private set; }

        public void ApplyCurrentValues(ParameterValues currentValues)
        {
            CurrentValues = currentValues;
        }
    }
}
