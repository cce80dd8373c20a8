// Stand-in for the spreadsheet program (not the real product): every Application object sees
// the one running instance, its workbooks, add-ins and macros registered by name.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.Excel
{
    public interface _Application
    {
        Workbook ActiveWorkbook { get; }
        object ActiveSheet { get; }
        Window ActiveWindow { get; }
        Workbooks Workbooks { get; }
        Sheets Sheets { get; }
        object Selection { get; }
        Application Application { get; }
        COMAddIns COMAddIns { get; }
        bool DisplayStatusBar { get; set; }
        object StatusBar { get; set; }
        bool ScreenUpdating { get; set; }
        bool DisplayAlerts { get; set; }
        XlCalculation Calculation { get; set; }
        int Hwnd { get; }
        object International([Optional] object Index);
        Range Range(object Cell1, [Optional] object Cell2);
        object Run([Optional] object Macro, [Optional] object Arg1, [Optional] object Arg2, [Optional] object Arg3);
    }

    public interface Application : _Application { }

    [ComVisible(true), ProgId("Excel.Application")]
    public class ApplicationClass : Application
    {
        static readonly Workbooks books = new Workbooks();
        static readonly Window window = new Window();
        static readonly COMAddIns addIns = new COMAddIns();
        static readonly Dictionary<string, Func<object[], object>> macros =
            new Dictionary<string, Func<object[], object>>(StringComparer.OrdinalIgnoreCase);
        static object statusBar = false;
        static bool displayStatusBar = true, screenUpdating = true, displayAlerts = true;
        static XlCalculation calculation = XlCalculation.xlCalculationAutomatic;
        internal static Range selection;

        /// <summary>Registers a macro that Run calls by name, whatever the letter case.</summary>
        public static void RegisterMacro(string name, Func<object[], object> macro) { macros[name] = macro; }

        public Workbook ActiveWorkbook => books.Active;
        public object ActiveSheet => books.Active?.ActiveSheet;
        public Window ActiveWindow => window;
        public Workbooks Workbooks => books;
        public Sheets Sheets => books.Active?.Sheets;
        public object Selection => selection;
        Application _Application.Application => this;
        public COMAddIns COMAddIns => addIns;
        public bool DisplayStatusBar { get => displayStatusBar; set => displayStatusBar = value; }
        public object StatusBar { get => statusBar; set => statusBar = value; }
        public bool ScreenUpdating { get => screenUpdating; set => screenUpdating = value; }
        public bool DisplayAlerts { get => displayAlerts; set => displayAlerts = value; }
        public XlCalculation Calculation { get => calculation; set => calculation = value; }
        /// <summary>
        /// Always 0 in this stub, where Excel gives the handle of its main window.
        /// </summary>
        public int Hwnd => 0;

        /// <summary>
        /// Only the list separator and the General format name are known here, and any other index
        /// throws; Excel answers many more indexes.
        /// </summary>
        public object International([Optional] object Index)
        {
            switch ((XlApplicationInternational)Convert.ToInt32(Index))
            {
                case XlApplicationInternational.xlListSeparator: return CultureInfo.CurrentCulture.TextInfo.ListSeparator;
                case XlApplicationInternational.xlGeneralFormatName: return "General";
                default: throw new COMException("International value not known: " + Index);
            }
        }

        public Range Range(object Cell1, [Optional] object Cell2)
        {
            string text = Cell1 as string;
            Workbook wb = books.Active;
            int bang = text == null ? -1 : text.LastIndexOf('!');
            if (bang >= 0)
                return wb.Sheets[Reference.SheetName(text.Substring(0, bang))].Range(text.Substring(bang + 1), Cell2);
            Name name = text == null ? null : wb.Names.Find(text);
            if (name != null) return name.RefersToRange;
            return ((Worksheet)wb.ActiveSheet).Range(Cell1, Cell2);
        }

        /// <summary>
        /// Takes at most three arguments, where Excel's Run takes up to thirty. Missing arguments
        /// become null and trailing nulls are dropped, so a macro's array ends at its last given
        /// argument.
        /// </summary>
        public object Run([Optional] object Macro, [Optional] object Arg1, [Optional] object Arg2, [Optional] object Arg3)
        {
            if (!macros.TryGetValue(Convert.ToString(Macro), out var macro))
                throw new COMException("Cannot run the macro '" + Macro + "'. The macro may not be available in this workbook.");
            var args = new List<object>();
            foreach (var a in new[] { Arg1, Arg2, Arg3 })
                args.Add(a is System.Reflection.Missing ? null : a);
            while (args.Count > 0 && args[args.Count - 1] == null)
                args.RemoveAt(args.Count - 1);
            return macro(args.ToArray());
        }
    }

    public class Window
    {
        public XlWindowState WindowState { get; set; } = XlWindowState.xlNormal;
    }

    public enum XlApplicationInternational { xlListSeparator = 5, xlGeneralFormatName = 26 }
    public enum XlCellType { xlCellTypeFormulas = -4123 }
    public enum XlWindowState { xlMaximized = -4137, xlMinimized = -4140, xlNormal = -4143 }
    public enum XlHAlign { xlHAlignCenter = -4108 }
    public enum XlCalculation { xlCalculationAutomatic = -4105, xlCalculationManual = -4135 }
    public enum XlReferenceStyle { xlA1 = 1, xlR1C1 = -4150 }
}

namespace Microsoft.Office.Core
{
    /// <summary>Stand-in for an add-in registered with the spreadsheet program.</summary>
    public class COMAddIn
    {
        public string Description { get; set; }
        public object Connect { get; set; } = true;
    }

    public class COMAddIns : System.Collections.IEnumerable
    {
        readonly List<COMAddIn> items = new List<COMAddIn>();
        public void Add(COMAddIn addIn) => items.Add(addIn);
        public int Count => items.Count;
        public System.Collections.IEnumerator GetEnumerator() => items.GetEnumerator();
    }
}
