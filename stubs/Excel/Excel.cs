// Stand-in for Excel's automation interface (Microsoft.Office.Interop.Excel): not Excel, only the
// members that the add-in (002) and the simulator (008) call. Workbooks, sheets and cells live
// in memory (values, number formats, fonts, alignment, column widths, list objects and
// validation lists); Workbooks.Open, Workbook.Save, SaveAs and Close read and write real .xlsx
// files through ClosedXML. Application carries ProgId "Excel.Application", so CreateObject finds
// it. Application.Ready is False only while the stand-in is told that a cell is being edited.
// Application.Running counts the applications started and not yet quit, as the Excel processes
// left running.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using ClosedXML.Excel;

namespace Microsoft.Office.Interop.Excel
{
	public enum XlMousePointer { xlDefault = -4143, xlWait = 2 }
	public enum XlOrientation { xlHorizontal = -4128, xlUpward = -4171 }
	public enum Constants { xlLeft = -4131 }
	public enum XlListObjectSourceType { xlSrcRange = 1 }
	public enum XlYesNoGuess { xlYes = 1 }
	public enum XlDVType { xlValidateList = 3 }

	[ProgId("Excel.Application"), ComVisible(true)]
	public class Application
	{
		public Application()
		{
			Workbooks = new Workbooks(this);
			ActiveWindow = new Window(this);
			ScreenUpdating = true;
			Ready = true;
			Cursor = XlMousePointer.xlDefault;
			Running++;
		}

		/// <summary>
		/// How many applications were started and have not quit: Excel processes left running.
		/// </summary>
		public static int Running { get; private set; }

		private bool quit;

		public Workbooks Workbooks { get; private set; }
		public Workbook ActiveWorkbook { get; internal set; }
		public Window ActiveWindow { get; private set; }
		public XlMousePointer Cursor { get; set; }
		public bool ScreenUpdating { get; set; }
		public bool Visible { get; set; }

		/// <summary>
		/// False while a cell is being edited.
		/// </summary>
		public bool Ready { get; set; }

		public void Quit()
		{
			foreach (Workbook book in Workbooks.ToList())
				book.Close();
			if (!quit)
				Running--;
			quit = true;
		}
	}

	public class Window
	{
		internal Window(Application application) { Application = application; }
		public Application Application { get; private set; }
	}

	public class Workbooks : IEnumerable<Workbook>
	{
		private readonly List<Workbook> books = new List<Workbook>();
		private readonly Application application;

		internal Workbooks(Application application) { this.application = application; }

		public int Count { get { return books.Count; } }

		public Workbook Add()
		{
			Workbook book = new Workbook(application, "Book" + (books.Count + 1));
			book.Worksheets.Add();
			return Activate(book);
		}

		/// <summary>
		/// Reads the sheets, cell values, number formats and column widths of an .xlsx file.
		/// </summary>
		public Workbook Open(string Filename)
		{
			// Only values, number formats, bold and column widths are read from the file; font
			// sizes, alignment, tables and validation lists in it are dropped, unlike Excel, which
			// keeps them.
			string path = Path.GetFullPath(Filename);
			Workbook book = new Workbook(application, path);
			using (XLWorkbook file = new XLWorkbook(path))
			{
				foreach (IXLWorksheet source in file.Worksheets)
				{
					Worksheet sheet = book.Worksheets.Add(After: book.Worksheets.Count == 0 ? Type.Missing : (object)book.Worksheets[book.Worksheets.Count]);
					sheet.Name = source.Name;
					foreach (IXLCell cell in source.CellsUsed())
					{
						Cell target = sheet.CellAt(cell.Address.RowNumber, cell.Address.ColumnNumber, true);
						target.Value = cell.Value is string && (string)cell.Value == "" ? null : cell.Value;
						target.NumberFormat = cell.Style.NumberFormat.Format;
						target.Bold = cell.Style.Font.Bold;
					}
					foreach (IXLColumn column in source.ColumnsUsed())
						sheet.ColumnWidths[column.ColumnNumber()] = column.Width;
				}
			}
			book.Worksheets[1].Activate();
			return Activate(book);
		}

		private Workbook Activate(Workbook book)
		{
			books.Add(book);
			application.ActiveWorkbook = book;
			return book;
		}

		internal void Remove(Workbook book)
		{
			books.Remove(book);
			if (application.ActiveWorkbook == book)
				application.ActiveWorkbook = books.LastOrDefault();
		}

		public IEnumerator<Workbook> GetEnumerator() { return books.GetEnumerator(); }
		IEnumerator IEnumerable.GetEnumerator() { return books.GetEnumerator(); }
	}

	public class Workbook
	{
		internal Workbook(Application application, string fullName)
		{
			Application = application;
			FullName = fullName;
			Worksheets = new Sheets(this);
		}

		public Application Application { get; private set; }
		public string FullName { get; private set; }
		public Sheets Worksheets { get; private set; }
		internal Worksheet ActiveSheet { get; set; }

		/// <summary>
		/// A workbook never saved throws here in this stub, where Excel saves it under its default
		/// name and folder.
		/// </summary>
		public void Save()
		{
			if (!Path.IsPathRooted(FullName))
				throw new InvalidOperationException("The workbook " + FullName + " has never been saved; use SaveAs.");
			SaveAs(FullName);
		}

		/// <summary>
		/// Writes every sheet to an .xlsx file, in order, with what the cells hold.
		/// </summary>
		public void SaveAs(string Filename)
		{
			using (XLWorkbook file = new XLWorkbook())
			{
				foreach (Worksheet sheet in Worksheets)
					sheet.WriteTo(file.Worksheets.Add(sheet.Name));
				FullName = Path.GetFullPath(Filename);
				file.SaveAs(FullName);
			}
		}

		/// <summary>
		/// Close takes no SaveChanges argument and never saves or prompts; unsaved changes are
		/// simply dropped, where Excel would ask.
		/// </summary>
		public void Close()
		{
			Application.Workbooks.Remove(this);
		}
	}

	public class Sheets : IEnumerable<Worksheet>
	{
		private readonly List<Worksheet> sheets = new List<Worksheet>();
		private readonly Workbook workbook;

		internal Sheets(Workbook workbook) { this.workbook = workbook; }

		public int Count { get { return sheets.Count; } }

		/// <summary>
		/// A sheet by 1-based position or by name; a missing name throws, as Excel does.
		/// </summary>
		[IndexerName("Item")]
		public Worksheet this[object Index]
		{
			get
			{
				string name = Index as string;
				// A position out of range throws the list's ArgumentOutOfRangeException here, not
				// the COMException that Excel raises.
				if (name == null)
					return sheets[Convert.ToInt32(Index) - 1];
				Worksheet sheet = sheets.FirstOrDefault(s => string.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase));
				if (sheet == null)
					throw new COMException("Invalid index: no sheet named " + name + ".", unchecked((int)0x8002000B));
				return sheet;
			}
		}

		/// <summary>
		/// A new sheet before the active one, or after the sheet given; it becomes active.
		/// </summary>
		public Worksheet Add(object Before = null, object After = null, object Count = null, object Type = null)
		{
			// Count and Type are ignored: one worksheet is always added, where Excel adds Count
			// sheets of the given type.
			Worksheet sheet = new Worksheet(workbook, NewName());
			Worksheet after = After as Worksheet, before = Before as Worksheet ?? workbook.ActiveSheet;
			int position = after != null ? sheets.IndexOf(after) + 1 : before != null ? sheets.IndexOf(before) : 0;
			sheets.Insert(Math.Max(0, position), sheet);
			sheet.Activate();
			return sheet;
		}

		private string NewName()
		{
			int n = sheets.Count + 1;
			while (sheets.Any(s => string.Equals(s.Name, "Sheet" + n, StringComparison.OrdinalIgnoreCase)))
				n++;
			return "Sheet" + n;
		}

		public IEnumerator<Worksheet> GetEnumerator() { return sheets.GetEnumerator(); }
		IEnumerator IEnumerable.GetEnumerator() { return sheets.GetEnumerator(); }
	}

	internal class Cell
	{
		public object Value;
		public string NumberFormat;
		public bool? Bold;
		public double? FontSize;
		public int? HorizontalAlignment;
		public int? Orientation;
	}

	public class Worksheet
	{
		internal const int MaxRows = 1048576, MaxColumns = 16384;
		private readonly Dictionary<long, Cell> cells = new Dictionary<long, Cell>();
		internal readonly Dictionary<int, Cell> RowStyles = new Dictionary<int, Cell>();
		internal readonly Dictionary<int, Cell> ColumnStyles = new Dictionary<int, Cell>();
		internal readonly Dictionary<int, double> ColumnWidths = new Dictionary<int, double>();

		internal Worksheet(Workbook workbook, string name)
		{
			Parent = workbook;
			Name = name;
			ListObjects = new ListObjects(this);
		}

		public Workbook Parent { get; private set; }
		public string Name { get; set; }
		public ListObjects ListObjects { get; private set; }
		internal List<Tuple<Range, string>> Validations = new List<Tuple<Range, string>>();

		public void Activate() { Parent.ActiveSheet = this; }

		public Range Cells { get { return new Range(this, 1, 1, MaxRows, MaxColumns); } }

		/// <summary>
		/// Columns gives the whole cell range, so its Count is the number of cells, unlike Excel,
		/// where it counts columns.
		/// </summary>
		public Range Columns { get { return Cells; } }

		public Range Range(object Cell1, object Cell2)
		{
			// Both corners must be Range objects; an address string such as "A1" fails the cast
			// here, while Excel accepts it.
			Range a = (Range)Cell1, b = (Range)Cell2;
			return new Range(this, Math.Min(a.Row, b.Row), Math.Min(a.Column, b.Column), Math.Max(a.LastRow, b.LastRow), Math.Max(a.LastColumn, b.LastColumn));
		}

		/// <summary>
		/// From A1 to the last row and column that hold a value.
		/// </summary>
		public Range UsedRange
		{
			get
			{
				// The range always starts at A1 and counts only cells with a value, where Excel's
				// starts at the first used cell and includes cells that are only formatted.
				var used = cells.Where(c => c.Value.Value != null).Select(c => c.Key).ToList();
				return new Range(this, 1, 1, used.Count == 0 ? 1 : used.Max(k => RowOf(k)), used.Count == 0 ? 1 : used.Max(k => ColumnOf(k)));
			}
		}

		internal Cell CellAt(int row, int column, bool create)
		{
			Cell cell;
			long key = ((long)row << 16) | (uint)column;
			if (!cells.TryGetValue(key, out cell) && create)
				cells[key] = cell = new Cell();
			return cell;
		}

		internal IEnumerable<KeyValuePair<long, Cell>> AllCells { get { return cells; } }

		internal static int RowOf(long key) { return (int)(key >> 16); }

		internal static int ColumnOf(long key) { return (int)(key & 0xFFFF); }

		internal void WriteTo(IXLWorksheet target)
		{
			foreach (var entry in ColumnStyles)
				Apply(target.Column(entry.Key).Style, entry.Value);
			foreach (var entry in RowStyles)
				Apply(target.Row(entry.Key).Style, entry.Value);
			foreach (var entry in cells)
			{
				IXLCell cell = target.Cell(RowOf(entry.Key), ColumnOf(entry.Key));
				Apply(cell.Style, entry.Value);
				if (entry.Value.Value != null)
				{
					cell.Value = entry.Value.Value;
					if (entry.Value.Value is string && cell.Style.NumberFormat.Format != "@")
						cell.DataType = XLDataType.Text;
				}
			}
			foreach (var width in ColumnWidths)
				target.Column(width.Key).Width = width.Value;
			foreach (ListObject list in ListObjects)
				target.Range(list.Range.Row, list.Range.Column, list.Range.LastRow, list.Range.LastColumn).CreateTable(list.Name).Theme = XLTableTheme.FromName(Convert.ToString(list.TableStyle));
			foreach (var validation in Validations)
				target.Range(validation.Item1.Row, validation.Item1.Column, validation.Item1.LastRow, validation.Item1.LastColumn).SetDataValidation().List("\"" + validation.Item2 + "\"", true);
		}

		private static void Apply(IXLStyle style, Cell format)
		{
			if (!string.IsNullOrEmpty(format.NumberFormat)) style.NumberFormat.Format = format.NumberFormat;
			if (format.Bold.HasValue) style.Font.Bold = format.Bold.Value;
			if (format.FontSize.HasValue) style.Font.FontSize = format.FontSize.Value;
			if (format.HorizontalAlignment == (int)Constants.xlLeft) style.Alignment.Horizontal = XLAlignmentHorizontalValues.Left;
			if (format.Orientation == (int)XlOrientation.xlUpward) style.Alignment.TextRotation = 90;
		}
	}

	/// <summary>
	/// A rectangle of cells, from (Row, Column) to (LastRow, LastColumn), 1-based.
	/// </summary>
	public class Range
	{
		private readonly Worksheet sheet;

		internal Range(Worksheet sheet, int row, int column, int lastRow, int lastColumn)
		{
			this.sheet = sheet;
			Row = row;
			Column = column;
			LastRow = lastRow;
			LastColumn = lastColumn;
		}

		public int Row { get; private set; }
		public int Column { get; private set; }
		internal int LastRow { get; private set; }
		internal int LastColumn { get; private set; }
		public Worksheet Worksheet { get { return sheet; } }

		/// <summary>
		/// The cell at (RowIndex, ColumnIndex) of this range; setting it sets that cell's value.
		/// </summary>
		[IndexerName("Item")]
		public object this[object RowIndex, object ColumnIndex]
		{
			get { return new Range(sheet, Row + Convert.ToInt32(RowIndex) - 1, Column + Convert.ToInt32(ColumnIndex) - 1, Row + Convert.ToInt32(RowIndex) - 1, Column + Convert.ToInt32(ColumnIndex) - 1); }
			set { ((Range)this[RowIndex, ColumnIndex]).Value2 = value is Range ? ((Range)value).Value2 : value; }
		}

		/// <summary>
		/// Cells, or rows (through Rows) or columns (through Columns).
		/// </summary>
		public int Count { get { return counting == 'R' ? LastRow - Row + 1 : counting == 'C' ? LastColumn - Column + 1 : (LastRow - Row + 1) * (LastColumn - Column + 1); } }

		private char counting;
		public Range Cells { get { return this; } }
		public Range Rows { get { return new Range(sheet, Row, Column, LastRow, LastColumn) { counting = 'R' }; } }
		public Range Columns { get { return new Range(sheet, Row, Column, LastRow, LastColumn) { counting = 'C' }; } }
		public Range EntireRow { get { return new Range(sheet, Row, 1, LastRow, Worksheet.MaxColumns); } }
		public Range EntireColumn { get { return new Range(sheet, 1, Column, Worksheet.MaxRows, LastColumn); } }
		public Font Font { get { return new Font(this); } }
		public Validation Validation { get { return new Validation(this); } }

		/// <summary>
		/// Reading gives only the top-left cell's value, where Excel gives an array for a range of
		/// many cells; an array written is stored whole in every cell rather than spread.
		/// </summary>
		public object Value2
		{
			get { Cell cell = sheet.CellAt(Row, Column, false); return cell == null ? null : cell.Value; }
			set { Format(c => c.Value = value is DBNull ? null : value, false); }
		}

		public object NumberFormat
		{
			get { Cell cell = Style(); return cell == null ? "General" : cell.NumberFormat ?? "General"; }
			set { Format(c => c.NumberFormat = Convert.ToString(value), true); }
		}

		public object HorizontalAlignment
		{
			get { Cell cell = Style(); return cell == null ? null : cell.HorizontalAlignment; }
			set { Format(c => c.HorizontalAlignment = Convert.ToInt32(value), true); }
		}

		public object Orientation
		{
			get { Cell cell = Style(); return cell == null ? null : cell.Orientation; }
			set { Format(c => c.Orientation = Convert.ToInt32(value), true); }
		}

		public object ColumnWidth
		{
			get { double width; return sheet.ColumnWidths.TryGetValue(Column, out width) ? width : 8.43; }
			set { for (int c = Column; c <= LastColumn; c++) sheet.ColumnWidths[c] = Convert.ToDouble(value); }
		}

		/// <summary>
		/// Widths from the longest text each column holds.
		/// </summary>
		public object AutoFit()
		{
			// The width is the longest text's character count plus 2, at most 255, where Excel
			// measures the text as drawn in its font.
			foreach (var group in sheet.AllCells.Where(c => c.Value.Value != null).GroupBy(c => Worksheet.ColumnOf(c.Key)))
			{
				if (group.Key >= Column && group.Key <= LastColumn)
					sheet.ColumnWidths[group.Key] = Math.Min(255, group.Max(c => Convert.ToString(c.Value.Value).Length) + 2);
			}
			return true;
		}

		/// <summary>
		/// The style that applies to the top-left cell: each part its own, else its row's, else its column's.
		/// </summary>
		internal Cell Style()
		{
			Cell own = sheet.CellAt(Row, Column, false), row, column;
			sheet.RowStyles.TryGetValue(Row, out row);
			sheet.ColumnStyles.TryGetValue(Column, out column);
			Cell[] styles = new[] { own, row, column }.Where(s => s != null).ToArray();
			return styles.Length == 0 ? null : new Cell
			{
				NumberFormat = styles.Select(s => s.NumberFormat).FirstOrDefault(v => v != null),
				Bold = styles.Select(s => s.Bold).FirstOrDefault(v => v != null),
				FontSize = styles.Select(s => s.FontSize).FirstOrDefault(v => v != null),
				HorizontalAlignment = styles.Select(s => s.HorizontalAlignment).FirstOrDefault(v => v != null),
				Orientation = styles.Select(s => s.Orientation).FirstOrDefault(v => v != null)
			};
		}

		/// <summary>
		/// Applies to every cell; whole rows and columns keep it as their style.
		/// </summary>
		internal void Format(Action<Cell> change, bool style)
		{
			if (style && Column == 1 && LastColumn == Worksheet.MaxColumns)
				for (int r = Row; r <= LastRow; r++) change(sheet.RowStyles.TryGetValue(r, out Cell s) ? s : sheet.RowStyles[r] = new Cell());
			else if (style && Row == 1 && LastRow == Worksheet.MaxRows)
				for (int c = Column; c <= LastColumn; c++) change(sheet.ColumnStyles.TryGetValue(c, out Cell s) ? s : sheet.ColumnStyles[c] = new Cell());
			if (style && (LastColumn == Worksheet.MaxColumns || LastRow == Worksheet.MaxRows))
			{
				foreach (var entry in sheet.AllCells.ToList())
				{
					int r = Worksheet.RowOf(entry.Key), c = Worksheet.ColumnOf(entry.Key);
					if (r >= Row && r <= LastRow && c >= Column && c <= LastColumn) change(entry.Value);
				}
				return;
			}
			for (int r = Row; r <= LastRow; r++)
				for (int c = Column; c <= LastColumn; c++)
					change(sheet.CellAt(r, c, true));
		}
	}

	public class Font
	{
		private readonly Range range;
		internal Font(Range range) { this.range = range; }

		public object Bold
		{
			get { Cell cell = range.Style(); return cell != null && cell.Bold == true; }
			set { range.Format(c => c.Bold = Convert.ToBoolean(value), true); }
		}

		public object Size
		{
			get { Cell cell = range.Style(); return cell == null || cell.FontSize == null ? 11.0 : cell.FontSize.Value; }
			set { range.Format(c => c.FontSize = Convert.ToDouble(value), true); }
		}
	}

	public class Validation
	{
		private readonly Range range;
		internal Validation(Range range) { this.range = range; }

		/// <summary>
		/// A list validation: Formula1 holds the comma-separated choices.
		/// </summary>
		public void Add(XlDVType Type, object AlertStyle = null, object Operator = null, object Formula1 = null, object Formula2 = null)
		{
			// Only the range and Formula1 are kept: any Type becomes a list, and AlertStyle,
			// Operator and Formula2 are ignored.
			range.Worksheet.Validations.Add(Tuple.Create(range, Convert.ToString(Formula1)));
		}

		public string Formula1
		{
			get { var v = range.Worksheet.Validations.LastOrDefault(x => x.Item1.Row <= range.Row && x.Item1.LastRow >= range.Row && x.Item1.Column <= range.Column && x.Item1.LastColumn >= range.Column); return v == null ? null : v.Item2; }
		}
	}

	public class ListObjects : IEnumerable<ListObject>
	{
		private readonly List<ListObject> lists = new List<ListObject>();
		private readonly Worksheet sheet;
		internal ListObjects(Worksheet sheet) { this.sheet = sheet; }

		public ListObject AddEx(XlListObjectSourceType SourceType, object Source, object LinkSource, XlYesNoGuess XlListObjectHasHeaders, object Destination, object TableStyleName)
		{
			ListObject list = new ListObject { Range = (Range)Source, Name = "Table" + (lists.Count + 1), TableStyle = TableStyleName as string ?? "TableStyleMedium2" };
			lists.Add(list);
			return list;
		}

		[IndexerName("Item")]
		public ListObject this[object Index]
		{
			// A missing name throws InvalidOperationException from First here, not a COMException
			// as in Excel.
			get { return Index is string ? lists.First(l => l.Name == (string)Index) : lists[Convert.ToInt32(Index) - 1]; }
		}

		public int Count { get { return lists.Count; } }

		public IEnumerator<ListObject> GetEnumerator() { return lists.GetEnumerator(); }
		IEnumerator IEnumerable.GetEnumerator() { return lists.GetEnumerator(); }
	}

	public class ListObject
	{
		public string Name { get; set; }
		public object TableStyle { get; set; }
		public Range Range { get; internal set; }
	}
}
