/*
 * Takes two or five arguments, so a logon needs all three of database, user and password. A wrong
 * count or an unknown action writes to standard error and returns 2; otherwise it returns 0.
 */
using System;

// Example: opens a report definition with CS_Base.Form1, lists its tables and fields, applies a
// logon when one is given, then previews, exports or prints the report.
namespace CS_Base.Example
{
    static class Program
    {
        /// <summary>
        /// The Windows Forms dialogs, such as the preview and export windows, need a
        /// single-threaded apartment.
        /// </summary>
        [STAThread]
        static int Main(string[] args)
        {
            if (args.Length != 2 && args.Length != 5)
            {
                Console.Error.WriteLine("usage: CSBaseExample REPORT preview|export|print [DATABASE USER PASSWORD]");
                return 2;
            }
            Form1 report = new Form1();
            // The result is not checked, so a report that failed to open still goes on to the
            // listing and the action.
            report.OpenCrystalTemplate(args[0]);
            int tables = report.GetTables(true);
            for (int t = 0; t < tables; t++)
            {
                string table = report.GetTableName(t);
                Console.WriteLine("Table " + table + " at " + report.GetLocation(t));
                for (int f = 0; f < report.GetFieldCount(table); f++)
                    Console.WriteLine("  " + report.GetDatabaseFieldName(table, f) + " type " + report.GetDatabaseFieldType(table, f)
                        + ", " + report.GetDatabaseFieldBytes(table, f) + " bytes");
            }
            if (args.Length == 5)
                report.ConfigureCrystalReports(args[2], args[3], args[4]);
            switch (args[1])
            {
                case "preview":
                    report.PreviewCrystalReport(args[0]);
                    break;
                case "export":
                    report.ExportCrystalReport(true);
                    break;
                case "print":
                    report.PrintCrystalReport(true);
                    break;
                // An unknown action is found only after the listing and any logon have run.
                default:
                    Console.Error.WriteLine("unknown action " + args[1]);
                    return 2;
            }
            return 0;
        }
    }
}
