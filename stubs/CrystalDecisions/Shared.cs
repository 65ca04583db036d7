// Stand-in for the report engine (CrystalDecisions.Shared): only the types and members that
// CS_Base.Form1 calls. See ReportDocument.cs for the report definition file that it reads.
using System.Collections;
using System.Collections.Generic;

namespace CrystalDecisions.Shared
{
    /// <summary>The type code of a field, as the report definition file gives it.</summary>
    public enum FieldValueType
    {
    }

    /// <summary>Positions are what CS_Base.Form1 casts its format list index to.</summary>
    public enum ExportFormatType
    {
        NoFormat,
        CrystalReport,
        RichText,
        WordForWindows,
        Excel,
        PortableDocFormat,
        HTML32,
        HTML40,
        ExcelRecord,
        Text,
        CharacterSeparatedValues,
        TabSeperatedText,
        EditableRTF,
        Xml
    }

    public enum ExportDestinationType
    {
        DiskFile
    }

    public enum CsvExportMode
    {
        Standard
    }

    public enum CsvExportSectionsOption
    {
        Export
    }

    public class ConnectionInfo
    {
        public string DatabaseName;
        public string UserID;
        public string Password;
        public string ServerName;
    }

    public class TableLogOnInfo
    {
        public ConnectionInfo ConnectionInfo;
    }

    public class DiskFileDestinationOptions
    {
        public string DiskFileName;
    }

    public class HTMLFormatOptions
    {
        public string HTMLBaseFolderName;
        public string HTMLFileName;
        public bool HTMLEnableSeparatedPages;
        public bool HTMLHasPageNavigator;
        public int FirstPageNumber;
        public int LastPageNumber;
    }

    public class CharacterSeparatedValuesFormatOptions
    {
        public CsvExportMode ExportMode;
        public CsvExportSectionsOption ReportSectionsOption;
    }

    public class ExportOptions
    {
        public ExportDestinationType ExportDestinationType;
        public ExportFormatType ExportFormatType;
        public object FormatOptions;
        public object DestinationOptions;
    }

    public abstract class ParameterValue
    {
        public abstract bool IsRange { get; }
    }

    public class ParameterDiscreteValue : ParameterValue
    {
        public object Value;

        public override bool IsRange
        {
            get { return false; }
        }

        public override string ToString()
        {
            return "" + Value;
        }
    }

    public class ParameterRangeValue : ParameterValue
    {
        public object StartValue;
        public object EndValue;

        public override bool IsRange
        {
            get { return true; }
        }

        public override string ToString()
        {
            return StartValue + ".." + EndValue;
        }
    }

    public class ParameterValues : IEnumerable
    {
        private readonly List<ParameterValue> mValues = new List<ParameterValue>();

        public void Add(ParameterValue value)
        {
            mValues.Add(value);
        }

        public IEnumerator GetEnumerator()
        {
            return mValues.GetEnumerator();
        }

        public override string ToString()
        {
            return string.Join(", ", mValues);
        }
    }

    public class ParameterField
    {
        public string Name;
    }

    public class ParameterFields : IEnumerable
    {
        internal readonly List<ParameterField> Fields = new List<ParameterField>();

        public IEnumerator GetEnumerator()
        {
            return Fields.GetEnumerator();
        }
    }
}
