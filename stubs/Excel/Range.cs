// Stand-in for the spreadsheet program's ranges (not the real product): one or more rectangular
// areas of a worksheet's in-memory cells.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    public class Range : IEnumerable
    {
        enum Kind { Cells, Rows, Columns }

        readonly Worksheet ws;
        internal readonly List<Area> Areas;
        readonly Kind kind;

        internal Range(Worksheet ws, Area area) : this(ws, new List<Area> { area }, Kind.Cells) { }

        Range(Worksheet ws, List<Area> areas, Kind kind)
        {
            this.ws = ws;
            Areas = areas;
            this.kind = kind;
        }

        Area First => Areas[0];

        public Worksheet Worksheet => ws;
        public int Row => First.R1;
        public int Column => First.C1;
        public Range Rows => new Range(ws, Areas, Kind.Rows);
        public Range Columns => new Range(ws, Areas, Kind.Columns);
        public Range Cells => new Range(ws, Areas, Kind.Cells);
        /// <summary>
        /// Always the top-left cell alone, since nothing is merged in this stub; Excel gives the
        /// whole merged area when that cell is merged.
        /// </summary>
        public Range MergeArea => new Range(ws, new Area(Row, Column, Row, Column));
        public Range EntireRow => new Range(ws, new Area(First.R1, 1, First.R2, Reference.MaxCol));
        public Range EntireColumn => new Range(ws, new Area(1, First.C1, Reference.MaxRow, First.C2));
        /// <summary>
        /// Font, HorizontalAlignment and ShrinkToFit live on this Range object only and are never
        /// stored in the cells, so another Range over the same cells starts blank, unlike Excel,
        /// which formats the cells.
        /// </summary>
        public Font Font { get; } = new Font();
        public object HorizontalAlignment { get; set; }
        public object ShrinkToFit { get; set; }

        public int Count =>
            kind == Kind.Rows ? First.R2 - First.R1 + 1 :
            kind == Kind.Columns ? First.C2 - First.C1 + 1 :
            Areas.Sum(a => (a.R2 - a.R1 + 1) * (a.C2 - a.C1 + 1));

        /// <summary>The cell at row and column, counted from this range's top-left cell.</summary>
        public object this[object RowIndex, object ColumnIndex]
        {
            get => CellAt(RowIndex, ColumnIndex);
            set => CellAt(RowIndex, ColumnIndex).Value = value;
        }

        Range CellAt(object row, object col)
        {
            int r = Row + Convert.ToInt32(row) - 1, c = Column + Convert.ToInt32(col) - 1;
            return new Range(ws, new Area(r, c, r, c));
        }

        public Range Offset([Optional] object RowOffset, [Optional] object ColumnOffset)
        {
            int dr = Int(RowOffset), dc = Int(ColumnOffset);
            var areas = Areas.Select(a => new Area(a.R1 + dr, a.C1 + dc, a.R2 + dr, a.C2 + dc)).ToList();
            if (!areas.All(Reference.OnSheet))
                throw new COMException("Method 'Offset' of object 'Range' failed");
            return new Range(ws, areas, Kind.Cells);
        }

        static int Int(object o) => o == null || o is System.Reflection.Missing ? 0 : Convert.ToInt32(o);

        public string Address => string.Join(",", Areas.Select(a => a.ToString(true, true)));

        /// <summary>
        /// ReferenceStyle is ignored, so the address is always in A1 style, whereas Excel can give
        /// R1C1.
        /// </summary>
        public string AddressLocal([Optional] object RowAbsolute, [Optional] object ColumnAbsolute, [Optional] object ReferenceStyle)
        {
            bool row = RowAbsolute is System.Reflection.Missing || Convert.ToBoolean(RowAbsolute);
            bool col = ColumnAbsolute is System.Reflection.Missing || Convert.ToBoolean(ColumnAbsolute);
            return string.Join(",", Areas.Select(a => a.ToString(row, col)));
        }

        IEnumerable<(int Row, int Col)> Positions()
        {
            foreach (var a in Areas.ToList())
                for (int r = a.R1; r <= a.R2; r++)
                    for (int c = a.C1; c <= a.C2; c++)
                        yield return (r, c);
        }

        /// <summary>The positions of the used cells inside this range, without walking the empty ones.</summary>
        IEnumerable<(int Row, int Col)> UsedPositions() =>
            ws.Cells_.Keys.Where(k => Areas.Any(a => a.Contains(k.Row, k.Col))).OrderBy(k => k.Row).ThenBy(k => k.Col).ToList();

        Cell FirstCell => ws.Get(Row, Column);

        void SetEach(Action<int, int> set)
        {
            foreach (var p in Positions().ToList()) set(p.Row, p.Col);
        }

        public object Value
        {
            // Reads only the top-left cell and gives a formula's text, as nothing is calculated;
            // Excel gives the formula's result, and a 2-D array for several cells.
            get => FirstCell?.Value;
            set => SetEach((r, c) => Set(r, c, value, CultureInfo.CurrentCulture));
        }

        public object Formula
        {
            get => FirstCell?.FormulaText ?? "";
            set => SetEach((r, c) => Set(r, c, value, CultureInfo.InvariantCulture));
        }

        /// <summary>An array formula over the whole range; other content reads back as its text.</summary>
        public object FormulaArray
        {
            get => FirstCell?.FormulaText ?? "";
            set
            {
                string text = Convert.ToString(value);
                if (!text.StartsWith("=")) { Formula = value; return; }
                Area area = First;
                SetEach((r, c) =>
                {
                    Set(r, c, text, CultureInfo.InvariantCulture);
                    ws.Get(r, c).ArrayArea = area;
                });
            }
        }

        public object Text => FirstCell?.Text ?? "";

        public object NumberFormat
        {
            get => FirstCell?.NumberFormat ?? "General";
            set => SetEach((r, c) => ws.GetOrAdd(r, c).NumberFormat = value);
        }

        /// <summary>
        /// A mix of formula and other cells gives false here; Excel gives null for a mix.
        /// </summary>
        public bool HasFormula => Positions().All(p => ws.Get(p.Row, p.Col)?.Formula != null);

        void Set(int row, int col, object value, IFormatProvider culture)
        {
            Cell cell = ws.Get(row, col);
            if (cell?.ArrayArea != null)
                foreach (var k in ws.Cells_.Where(p => p.Value.ArrayArea == cell.ArrayArea).Select(p => p.Value).ToList())
                    k.ArrayArea = null;
            string text = value as string;
            if (value == null || value is System.Reflection.Missing || text == "")
            {
                if (cell != null && Equals(cell.NumberFormat, "General")) ws.Clear(row, col);
                else if (cell != null) cell.Formula = null;
                if (cell != null) cell.Constant = null;
                return;
            }
            cell = ws.GetOrAdd(row, col);
            cell.Formula = null;
            cell.Constant = value;
            if (text == null) return;
            if (text.StartsWith("=")) { cell.Formula = text; cell.Constant = null; }
            else if (text.StartsWith("'")) cell.Constant = text.Substring(1);
            else if (double.TryParse(text, NumberStyles.Float, culture, out double d)) cell.Constant = d;
        }

        /// <summary>The formula cells of this range; fails when there are none.</summary>
        public Range SpecialCells(XlCellType Type, [Optional] object Value)
        {
            var found = UsedPositions().Where(p => ws.Get(p.Row, p.Col).Formula != null)
                                       .Select(p => new Area(p.Row, p.Col, p.Row, p.Col)).ToList();
            if (found.Count == 0) throw new COMException("No cells were found.");
            return new Range(ws, found, Kind.Cells);
        }

        /// <summary>
        /// Shift is ignored: unless the first area spans whole rows, the cells are only cleared and
        /// nothing moves up or left, where Excel would shift them.
        /// </summary>
        public object Delete([Optional] object Shift)
        {
            if (First.C1 == 1 && First.C2 == Reference.MaxCol) ws.DeleteRows(First.R1, First.R2);
            else SetEach((r, c) => ws.Clear(r, c));
            return true;
        }

        /// <summary>
        /// Changes no widths or heights, unlike Excel.
        /// </summary>
        public object AutoFit() => true;

        public object Select()
        {
            ws.Activate();
            ApplicationClass.selection = this;
            return true;
        }

        public IEnumerator GetEnumerator()
        {
            foreach (var p in Positions())
                yield return new Range(ws, new Area(p.Row, p.Col, p.Row, p.Col));
        }
    }

    public class Font
    {
        public object Bold { get; set; }
    }

    internal class Area
    {
        public readonly int R1, C1, R2, C2;
        public Area(int r1, int c1, int r2, int c2) { R1 = r1; C1 = c1; R2 = r2; C2 = c2; }
        public bool Contains(int r, int c) => r >= R1 && r <= R2 && c >= C1 && c <= C2;
        public override string ToString() => ToString(false, false);

        public string ToString(bool rowAbs, bool colAbs)
        {
            string one(int r, int c) => (colAbs ? "$" : "") + Reference.ColumnName(c) + (rowAbs ? "$" : "") + r;
            string first = one(R1, C1);
            return R1 == R2 && C1 == C2 ? first : first + ":" + one(R2, C2);
        }
    }

    internal static class Reference
    {
        public const int MaxRow = 1048576, MaxCol = 16384;

        public static string ColumnName(int col)
        {
            string s = "";
            for (; col > 0; col = (col - 1) / 26) s = (char)('A' + (col - 1) % 26) + s;
            return s;
        }

        /// <summary>The sheet part of a reference, without its quotes: 'My sheet' gives My sheet.</summary>
        public static string SheetName(string text) =>
            text.StartsWith("'") && text.EndsWith("'") ? text.Substring(1, text.Length - 2).Replace("''", "'") : text;

        /// <summary>Reads A1, $B$5, A1:C3, A:E (whole columns) or 2:4 (whole rows).</summary>
        public static bool TryParse(string text, out Area area)
        {
            area = null;
            string[] parts = text.Replace("$", "").ToUpperInvariant().Split(':');
            if (parts.Length > 2 || !Part(parts[0], out int r1, out int c1)) return false;
            int r2 = r1, c2 = c1;
            if (parts.Length == 2 && !Part(parts[1], out r2, out c2)) return false;
            if ((r1 == 0) != (r2 == 0) || (c1 == 0) != (c2 == 0)) return false;
            if (r1 == 0) { r1 = 1; r2 = MaxRow; }
            if (c1 == 0) { c1 = 1; c2 = MaxCol; }
            area = new Area(Math.Min(r1, r2), Math.Min(c1, c2), Math.Max(r1, r2), Math.Max(c1, c2));
            return OnSheet(area);
        }

        public static bool OnSheet(Area a) => a.R1 >= 1 && a.C1 >= 1 && a.R2 <= MaxRow && a.C2 <= MaxCol;

        static bool Part(string s, out int row, out int col)
        {
            int i = 0;
            row = col = 0;
            for (; i < s.Length && s[i] >= 'A' && s[i] <= 'Z'; i++)
                if ((col = col * 26 + (s[i] - 'A' + 1)) > MaxCol) return false;
            string digits = s.Substring(i);
            if (digits.Length > 0 && !int.TryParse(digits, NumberStyles.None, CultureInfo.InvariantCulture, out row)) return false;
            return s.Length > 0 && (digits.Length == 0 || row > 0);
        }
    }
}
