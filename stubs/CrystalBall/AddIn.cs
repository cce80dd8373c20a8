// Stand-in for the Crystal Ball add-in (not the real product). Loaded into the spreadsheet
// stand-in as a connected add-in, it answers the 'CBDevKit.xla'!cb.* macros from the model's
// definitions, which a workbook file keeps as tab-separated lines beside its cells:
//   @CB  Assumption        Sheet1!B5  NAME  TYPE  LABEL=VALUE|REF ...   (TYPE as "Normal", "Yes-No", "Student's t")
//   @CB  Correlation       Sheet1!B5  Sheet1!B6  COEFFICIENT|REF
//   @CB  Forecast          Sheet1!B9  NAME  N=VALUE ...                 (the values GetFore is asked for)
//   @CB  DecisionVariable  Sheet1!B10 NAME  LOWER|REF  UPPER|REF  Discrete|Continuous  [STEP|REF]
//   @CB  RunPreference     N  VALUE
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.Excel;

namespace CrystalBall
{
    public static class AddIn
    {
        const string Prefix = "'CBDevKit.xla'!cb.";
        static readonly Dictionary<int, object> reportOptions = new Dictionary<int, object>();

        /// <summary>Registers the add-in and its macros with the running spreadsheet program.</summary>
        public static void Load(Application app)
        {
            app.COMAddIns.Add(new COMAddIn { Description = "Crystal Ball (stand-in)", Connect = true });
            // In this stub the ResetND, Simulation and CheckData macros accept any arguments, do
            // nothing and give true, whereas the real add-in's macros of these names reset, run
            // and check a simulation.
            ApplicationClass.RegisterMacro(Prefix + "ResetND", a => true);
            ApplicationClass.RegisterMacro(Prefix + "Simulation", a => true);
            ApplicationClass.RegisterMacro(Prefix + "CheckData", a => true);
            ApplicationClass.RegisterMacro(Prefix + "CreateRptND", a => CreateReport(app, a));
            ApplicationClass.RegisterMacro(Prefix + "ClearDataND", a => ClearData(app));
            ApplicationClass.RegisterMacro(Prefix + "GetFore", a => GetFore(app, Convert.ToString(a[0]), Convert.ToInt32(a[1])));
            ApplicationClass.RegisterMacro(Prefix + "GetRunPrefs", a => GetRunPreference(app.ActiveWorkbook, Convert.ToInt32(a[0])));
        }

        static List<string[]> Definitions(Workbook wb, string kind) =>
            wb.AddInData.Select(l => l.Split('\t')).Where(f => f.Length > 2 && f[0] == "@CB" && f[1] == kind).ToList();

        /// <summary>The sheet and the relative address of a reference such as 'Sheet 1'!$B$5.</summary>
        static (string Sheet, string Cell) Split(string reference, string sheet)
        {
            int bang = reference.LastIndexOf('!');
            if (bang >= 0) sheet = reference.Substring(0, bang).Trim('\'');
            return (sheet, reference.Substring(bang + 1).Replace("$", "").ToUpperInvariant());
        }

        static bool Same(string a, string b, string sheet)
        {
            var (first, second) = (Split(a, sheet), Split(b, sheet));
            return first.Sheet.Equals(second.Sheet, StringComparison.OrdinalIgnoreCase) && first.Cell == second.Cell;
        }

        static object CreateReport(Application app, object[] args)
        {
            int option = Convert.ToInt32(args[0]);
            if (option != 1)
            {
                reportOptions[option] = args.Length > 1 ? args[1] : null;
                return true;
            }
            Workbook wb = app.ActiveWorkbook;
            var lines = new List<object[]> { new object[] { "Crystal Ball Report - Full" }, null };
            foreach (Worksheet ws in wb.Worksheets)
            {
                var blocks = new List<object[]>();
                foreach (var f in Definitions(wb, "Forecast").Where(f => Split(f[2], "").Sheet == ws.Name))
                    blocks.AddRange(new[] { Heading("Forecast: " + f[3], f[2]), null });
                foreach (var a in Definitions(wb, "Assumption").Where(f => Split(f[2], "").Sheet == ws.Name))
                    blocks.AddRange(AssumptionBlock(wb, ws, a));
                foreach (var d in Definitions(wb, "DecisionVariable").Where(f => Split(f[2], "").Sheet == ws.Name))
                    blocks.AddRange(DecisionVariableBlock(ws, d));
                if (blocks.Count == 0) continue;
                lines.Add(new object[] { "[" + wb.Name + "]" + ws.Name });
                lines.Add(null);
                lines.AddRange(blocks);
            }
            lines.Add(new object[] { "End of report" });

            Worksheet report = wb.Worksheets.Add();
            report.Name = Convert.ToString(reportOptions.TryGetValue(33, out var name) ? name : "Report");
            for (int row = 0; row < lines.Count; row++)
                for (int col = 0; lines[row] != null && col < lines[row].Length; col++)
                    if (lines[row][col] != null) report.Range("A1").Offset(row, col).Value = lines[row][col];
            report.Activate();
            return true;
        }

        static object[] Heading(string title, string cell)
        {
            var row = new object[10];
            row[0] = title;
            row[9] = "Cell: " + Split(cell, "").Cell;
            return row;
        }

        /// <summary>A row with a label in C, a value in E and, for a cell reference, the reference in G.</summary>
        static object[] ValueRow(Worksheet ws, string label, string value)
        {
            bool number = double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, out double d);
            return new object[] { null, null, label, null, number ? d : ws.Range(value).Value, null, number ? null : value };
        }

        static IEnumerable<object[]> AssumptionBlock(Workbook wb, Worksheet ws, string[] a)
        {
            yield return Heading("Assumption: " + a[3], a[2]);
            yield return null;
            yield return new object[] { null, a[4] + " distribution with parameters:" };
            foreach (var parameter in a.Skip(5))
            {
                int eq = parameter.LastIndexOf('=');
                yield return ValueRow(ws, parameter.Substring(0, eq), parameter.Substring(eq + 1));
            }
            yield return null;
            var partners = new List<object[]>();
            foreach (var c in Definitions(wb, "Correlation"))
            {
                string other = Same(c[2], a[2], ws.Name) ? c[3] : Same(c[3], a[2], ws.Name) ? c[2] : null;
                if (other == null) continue;
                var partner = Definitions(wb, "Assumption").FirstOrDefault(p => Same(p[2], other, ws.Name));
                var (sheet, cell) = Split(other, ws.Name);
                string where = sheet == ws.Name ? cell : "='" + sheet + "'!" + cell;
                bool number = double.TryParse(c[4], NumberStyles.Float, CultureInfo.InvariantCulture, out double coefficient);
                partners.Add(new object[] { null, null, (partner?[3] ?? cell) + " (" + where + ")", null, null, null, null,
                                            number ? (object)coefficient : ws.Range(c[4]).Value, number ? null : c[4] });
            }
            if (partners.Count == 0) yield break;
            yield return new object[] { null, "Correlated with:" };
            foreach (var p in partners) yield return p;
            yield return null;
        }

        static IEnumerable<object[]> DecisionVariableBlock(Worksheet ws, string[] d)
        {
            yield return Heading("Decision Variable: " + d[3], d[2]);
            yield return null;
            yield return new object[] { null, "Bounds:" };
            yield return ValueRow(ws, "Lower", d[4]);
            yield return ValueRow(ws, "Upper", d[5]);
            yield return null;
            yield return new object[] { null, "Type: " + d[6] };
            if (d.Length > 7) yield return ValueRow(ws, "Step", d[7]);
            yield return null;
        }

        /// <summary>Removes the definition of the selected cell, and its correlations.</summary>
        static object ClearData(Application app)
        {
            var selected = (Range)app.Selection;
            string sheet = selected.Worksheet.Name, cell = selected.AddressLocal(false, false);
            app.ActiveWorkbook.AddInData.RemoveAll(line =>
            {
                var f = line.Split('\t');
                return f.Length > 2 && f[0] == "@CB" && f[1] != "RunPreference" &&
                       (Same(f[2], cell, sheet) || (f[1] == "Correlation" && Same(f[3], cell, sheet)));
            });
            return true;
        }

        static object GetFore(Application app, string range, int index)
        {
            string sheet = ((Worksheet)app.ActiveSheet).Name;
            var forecast = Definitions(app.ActiveWorkbook, "Forecast").FirstOrDefault(f => Same(f[2], range, sheet))
                           ?? throw new COMException("No forecast is defined at " + range);
            string value = forecast.Skip(4).FirstOrDefault(v => v.StartsWith(index + "="))
                           ?? throw new COMException("The forecast at " + range + " has no value " + index);
            return double.Parse(value.Substring(value.IndexOf('=') + 1), CultureInfo.InvariantCulture);
        }

        static object GetRunPreference(Workbook wb, int index)
        {
            var preference = Definitions(wb, "RunPreference").FirstOrDefault(f => f[2] == index.ToString(CultureInfo.InvariantCulture));
            return preference == null ? 0.0 : double.Parse(preference[3], CultureInfo.InvariantCulture);
        }
    }
}
