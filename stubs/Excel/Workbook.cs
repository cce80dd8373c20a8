// Stand-in for the spreadsheet program's workbooks (not the real product). A workbook file is
// plain UTF-8 text, a line each:
//   Sheet name!A1<TAB>content          a used cell: a formula starts with "=", text that could
//                                      be read otherwise starts with "'"
//   Sheet name!A5:C5<TAB>{=formula}    an array formula over that area
//   #sheet<TAB>Sheet name              a sheet, in workbook order (so empty sheets are kept)
//   #name<TAB>Name<TAB>=Sheet!$A$1     a defined name
//   @...                               data of an add-in, kept as it is
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace Microsoft.Office.Interop.Excel
{
    public class Workbooks : IEnumerable
    {
        readonly List<Workbook> items = new List<Workbook>();
        int created;
        internal Workbook Active;

        public int Count => items.Count;

        public Workbook this[object Index]
        {
            get
            {
                if (Index is string name)
                    return items.FirstOrDefault(w => string.Equals(w.Name, name, StringComparison.OrdinalIgnoreCase))
                        ?? throw new COMException("Subscript out of range: " + name);
                int i = Convert.ToInt32(Index);
                if (i < 1 || i > items.Count) throw new COMException("Subscript out of range: " + i);
                return items[i - 1];
            }
        }

        /// <summary>
        /// Template is ignored, so each new book gets one empty Sheet1, whereas Excel builds the
        /// book from the template given.
        /// </summary>
        public Workbook Add([Optional] object Template)
        {
            var wb = new Workbook("Book" + ++created);
            wb.Sheets.AddSheet("Sheet1");
            return Register(wb);
        }

        /// <summary>
        /// Reads only the line format described above, not a real workbook file as Excel does.
        /// </summary>
        public Workbook Open(string Filename)
        {
            string path = Path.GetFullPath(Filename);
            var wb = new Workbook(Path.GetFileName(path)) { FullName = path };
            foreach (var line in File.ReadAllLines(path, Encoding.UTF8))
                wb.ReadLine(line);
            if (wb.Sheets.Count == 0) wb.Sheets.AddSheet("Sheet1");
            wb.ActiveSheet = wb.Sheets[1];
            return Register(wb);
        }

        Workbook Register(Workbook wb)
        {
            items.Add(wb);
            Active = wb;
            return wb;
        }

        internal void Remove(Workbook wb)
        {
            items.Remove(wb);
            if (Active == wb) Active = items.LastOrDefault();
        }

        public IEnumerator GetEnumerator() => items.ToList().GetEnumerator();
    }

    public class Workbook
    {
        internal Workbook(string name)
        {
            Name = name;
            FullName = name;
            Sheets = new Sheets(this);
            Names = new Names { Book = this };
        }

        public string Name { get; private set; }
        public string FullName { get; internal set; }
        public Sheets Sheets { get; }
        public Sheets Worksheets => Sheets;
        public Names Names { get; }
        public object ActiveSheet { get; internal set; }
        public Application Application => new ApplicationClass();
        /// <summary>Lines an add-in keeps in the workbook file (they start with "@").</summary>
        public List<string> AddInData { get; } = new List<string>();

        public void Activate() => Application.Workbooks.Active = this;

        /// <summary>
        /// Writes that line format whatever the extension, even .xlsx, where Excel writes a real
        /// workbook file of the chosen format.
        /// </summary>
        public void SaveAs([Optional] object Filename)
        {
            string path = Path.GetFullPath(Convert.ToString(Filename));
            if (Path.GetExtension(path) == "") path += ".xlsx";
            var lines = new List<string>();
            foreach (Worksheet ws in Sheets)
            {
                lines.Add("#sheet\t" + ws.Name);
                lines.AddRange(ws.FileLines());
            }
            lines.AddRange(Names.Items.Select(n => "#name\t" + n.Name + "\t" + n.RefersTo));
            lines.AddRange(AddInData);
            File.WriteAllLines(path, lines, new UTF8Encoding(false));
            FullName = path;
            Name = Path.GetFileName(path);
        }

        /// <summary>
        /// SaveChanges is ignored and nothing is saved, whereas Excel saves the book first when it
        /// is true.
        /// </summary>
        public void Close([Optional] object SaveChanges) => Application.Workbooks.Remove(this);

        internal void ReadLine(string line)
        {
            string[] parts = line.Split('\t');
            if (line.StartsWith("@")) AddInData.Add(line);
            else if (parts[0] == "#sheet") Sheet(parts[1]);
            else if (parts[0] == "#name") Names.Add(parts[1], parts[2]);
            else if (parts.Length > 1 && parts[0].Contains("!"))
            {
                int bang = parts[0].LastIndexOf('!');
                string content = line.Substring(parts[0].Length + 1);
                Range area = Sheet(parts[0].Substring(0, bang)).Range(parts[0].Substring(bang + 1));
                if (content.StartsWith("{=") && content.EndsWith("}"))
                    area.FormulaArray = content.Substring(1, content.Length - 2);
                else
                    area.Formula = content;
            }
        }

        Worksheet Sheet(string name) =>
            Sheets.Find(name) ?? Sheets.AddSheet(name);
    }

    public class Sheets : IEnumerable
    {
        readonly Workbook book;
        internal readonly List<Worksheet> Items = new List<Worksheet>();
        internal Sheets(Workbook book) { this.book = book; }

        public int Count => Items.Count;

        public Worksheet this[object Index]
        {
            get
            {
                if (Index is string name)
                    return Find(name) ?? throw new COMException("Subscript out of range: " + name);
                int i = Convert.ToInt32(Index);
                if (i < 1 || i > Items.Count) throw new COMException("Subscript out of range: " + i);
                return Items[i - 1];
            }
        }

        /// <summary>Inserts a new sheet before the active one and makes it active.</summary>
        public Worksheet Add([Optional] object Before, [Optional] object After, [Optional] object Count, [Optional] object Type)
        {
            int n = 1;
            while (Find("Sheet" + n) != null) n++;
            var ws = new Worksheet(book, "Sheet" + n);
            int at = book.ActiveSheet is Worksheet active ? Items.IndexOf(active) : Items.Count;
            Items.Insert(Math.Max(at, 0), ws);
            book.ActiveSheet = ws;
            return ws;
        }

        internal Worksheet AddSheet(string name)
        {
            var ws = new Worksheet(book, name);
            Items.Add(ws);
            if (book.ActiveSheet == null) book.ActiveSheet = ws;
            return ws;
        }

        internal Worksheet Find(string name) =>
            Items.FirstOrDefault(w => string.Equals(w.Name, name, StringComparison.OrdinalIgnoreCase));

        internal void Remove(Worksheet ws)
        {
            int i = Items.IndexOf(ws);
            Items.Remove(ws);
            if (book.ActiveSheet == ws)
                book.ActiveSheet = Items.Count == 0 ? null : Items[Math.Min(i, Items.Count - 1)];
        }

        public IEnumerator GetEnumerator() => Items.ToList().GetEnumerator();
    }

    public interface Name
    {
        string Name { get; }
        string RefersTo { get; }
        Range RefersToRange { get; }
    }

    public class Names : IEnumerable
    {
        internal readonly List<Name> Items = new List<Name>();
        internal Workbook Book;

        /// <summary>
        /// A name already present is added again rather than redefined as in Excel, and Find then
        /// gives the first one added.
        /// </summary>
        public Name Add(string Name, string RefersTo)
        {
            var n = new DefinedName(this, Name, RefersTo);
            Items.Add(n);
            return n;
        }

        internal Name Find(string name) =>
            Items.FirstOrDefault(n => string.Equals(n.Name, name, StringComparison.OrdinalIgnoreCase));

        public IEnumerator GetEnumerator() => Items.ToList().GetEnumerator();

        class DefinedName : Name
        {
            readonly Names owner;
            public DefinedName(Names owner, string name, string refersTo)
            {
                this.owner = owner;
                Name = name;
                RefersTo = refersTo;
            }
            public string Name { get; }
            public string RefersTo { get; }
            public Range RefersToRange
            {
                get
                {
                    string text = RefersTo.TrimStart('=');
                    int bang = text.LastIndexOf('!');
                    Worksheet ws = bang < 0 ? null : owner.Book.Sheets.Find(Reference.SheetName(text.Substring(0, bang)));
                    if (ws == null || !Reference.TryParse(text.Substring(bang + 1), out var area))
                        throw new COMException("The name " + Name + " refers to no range.");
                    return new Range(ws, area);
                }
            }
        }
    }
}
