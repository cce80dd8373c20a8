// Stand-in for the spreadsheet program's worksheets (not the real product): cells in memory,
// no calculation engine.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    public interface _Worksheet
    {
        string Name { get; set; }
        Range Range(object Cell1, [Optional] object Cell2);
    }

    public class Worksheet : _Worksheet
    {
        internal readonly Workbook Book;
        internal readonly Dictionary<(int Row, int Col), Cell> Cells_ = new Dictionary<(int, int), Cell>();

        internal Worksheet(Workbook book, string name)
        {
            Book = book;
            Name = name;
        }

        string name;

        /// <summary>Refused, as by the program, when another sheet of the workbook has the name.</summary>
        public string Name
        {
            get => name;
            // Only duplicates are refused; Excel also refuses a blank name, one over 31
            // characters, or one holding : \ / ? * [ or ].
            set
            {
                if (Book.Sheets.Items.Any(s => s != this && string.Equals(s.Name, value, StringComparison.OrdinalIgnoreCase)))
                    throw new COMException("That name is already taken: " + value);
                name = value;
            }
        }

        /// <summary>The bounding box of the used cells; $A$1 on an empty sheet.</summary>
        public Range UsedRange
        {
            get
            {
                if (Cells_.Count == 0) return new Range(this, new Area(1, 1, 1, 1));
                return new Range(this, new Area(Cells_.Keys.Min(k => k.Row), Cells_.Keys.Min(k => k.Col),
                                                Cells_.Keys.Max(k => k.Row), Cells_.Keys.Max(k => k.Col)));
            }
        }

        public Range Range(object Cell1, [Optional] object Cell2)
        {
            Area a = Resolve(Cell1);
            if (Cell2 == null || Cell2 is System.Reflection.Missing) return new Range(this, a);
            Area b = Resolve(Cell2);
            return new Range(this, new Area(Math.Min(a.R1, b.R1), Math.Min(a.C1, b.C1), Math.Max(a.R2, b.R2), Math.Max(a.C2, b.C2)));
        }

        Area Resolve(object cell)
        {
            if (cell is Range r) return r.Areas[0];
            string text = Convert.ToString(cell);
            int bang = text.LastIndexOf('!');
            if (bang >= 0 && string.Equals(Reference.SheetName(text.Substring(0, bang)), Name, StringComparison.OrdinalIgnoreCase))
                text = text.Substring(bang + 1);
            if (Reference.TryParse(text, out var area)) return area;
            Name name = Book.Names.Find(text);
            if (name != null && name.RefersToRange.Worksheet == this) return name.RefersToRange.Areas[0];
            throw new COMException("Method 'Range' of object '_Worksheet' failed: " + text);
        }

        public void Activate()
        {
            Book.Activate();
            Book.ActiveSheet = this;
        }

        /// <summary>
        /// Replace is ignored, so this only activates the sheet; in Excel, false adds it to the
        /// sheets already selected.
        /// </summary>
        public void Select([Optional] object Replace) => Activate();

        /// <summary>
        /// Removes even the last sheet and asks nothing, while Excel refuses to delete a book's
        /// only visible sheet.
        /// </summary>
        public void Delete() => Book.Sheets.Remove(this);

        internal Cell Get(int row, int col) => Cells_.TryGetValue((row, col), out var c) ? c : null;

        internal Cell GetOrAdd(int row, int col)
        {
            if (!Cells_.TryGetValue((row, col), out var c)) Cells_[(row, col)] = c = new Cell();
            return c;
        }

        internal void Clear(int row, int col) => Cells_.Remove((row, col));

        /// <summary>Removes rows first..last; the rows below move up.</summary>
        internal void DeleteRows(int first, int last)
        {
            int count = last - first + 1;
            foreach (var key in Cells_.Keys.Where(k => k.Row >= first).OrderBy(k => k.Row).ToList())
            {
                var cell = Cells_[key];
                Cells_.Remove(key);
                if (key.Row > last) Cells_[(key.Row - count, key.Col)] = cell;
            }
        }

        internal IEnumerable<string> FileLines()
        {
            foreach (var pair in Cells_.OrderBy(p => p.Key.Row).ThenBy(p => p.Key.Col))
            {
                Cell c = pair.Value;
                if (c.ArrayArea != null)
                {
                    if (c.ArrayArea.R1 == pair.Key.Row && c.ArrayArea.C1 == pair.Key.Col)
                        yield return Name + "!" + c.ArrayArea + "\t{" + c.Formula + "}";
                }
                else
                    yield return Name + "!" + new Area(pair.Key.Row, pair.Key.Col, pair.Key.Row, pair.Key.Col) + "\t" + c.FileText();
            }
        }
    }

    /// <summary>A cell's content: a formula (text starting with "=") or a constant.</summary>
    internal class Cell
    {
        public string Formula;
        public object Constant;
        public Area ArrayArea;
        public object NumberFormat = "General";

        public object Value => Formula ?? Constant;

        public string FormulaText => Formula ?? (Constant is double d ? d.ToString(CultureInfo.InvariantCulture) : Convert.ToString(Constant));

        public string Text => Formula ?? Convert.ToString(Constant, CultureInfo.CurrentCulture);

        public string FileText()
        {
            if (Formula != null) return Formula;
            if (Constant is string s && (s.StartsWith("=") || s.StartsWith("'") || s.StartsWith("{=") ||
                                         double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, out _)))
                return "'" + s;
            return FormulaText;
        }
    }
}
