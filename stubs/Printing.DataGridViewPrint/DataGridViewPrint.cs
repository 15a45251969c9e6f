// Stand-in for the DataGridView printing library that the option sheet printer uses (namespace
// Printing.DataGridViewPrint). It prints a DataGridView through a PrintDocument: a title, a header
// block, the grid's rows page by page under its column headers, and a footer block that is told the
// page number and page count. Only the members that the program calls are here; written from its
// calls.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Printing;
using System.Linq;
using System.Windows.Forms;

namespace Printing.DataGridViewPrint
{
	/// <summary>The codes a print block may write, such as "Page 2 of 5".</summary>
	public enum CodeEnum
	{
		PageNumber,
		TotalPages
	}

	/// <summary>The printable area of a page.</summary>
	public class DocumentMetrics
	{
		public int PrintAbleWidth { get; set; }
		public int PrintAbleHeight { get; set; }
		public int LeftMargin { get; set; }
		public int TopMargin { get; set; }

		/// <summary>The area within the margins of the page being printed.</summary>
		public static DocumentMetrics FromMarginBounds(Rectangle marginBounds)
		{
			return new DocumentMetrics
			{
				LeftMargin = marginBounds.Left,
				TopMargin = marginBounds.Top,
				PrintAbleWidth = marginBounds.Width,
				PrintAbleHeight = marginBounds.Height
			};
		}
	}

	/// <summary>A block printed on every page; Rectangle is where it is drawn.</summary>
	public abstract class PrintBlock
	{
		public RectangleF Rectangle { get; set; }

		public virtual SizeF GetSize(Graphics g, DocumentMetrics metrics)
		{
			return SizeF.Empty;
		}

		public virtual void Draw(Graphics g, Dictionary<CodeEnum, string> codes)
		{
		}
	}

	/// <summary>A centred title line.</summary>
	public class TitlePrintBlock : PrintBlock
	{
		private readonly Font _font = new Font("Tahoma", 14, FontStyle.Bold, GraphicsUnit.Point);

		public string Title { get; set; }
		public Color ForeColor { get; set; } = Color.Black;

		public override SizeF GetSize(Graphics g, DocumentMetrics metrics)
		{
			return new SizeF(metrics.PrintAbleWidth, g.MeasureString(Title ?? "", _font).Height + 10);
		}

		public override void Draw(Graphics g, Dictionary<CodeEnum, string> codes)
		{
			using (var brush = new SolidBrush(ForeColor))
			using (var format = new StringFormat { Alignment = StringAlignment.Center })
				g.DrawString(Title ?? "", _font, brush, Rectangle, format);
		}
	}

	/// <summary>A grid that prints through its document's events.</summary>
	public interface IPrintingDataGridViewProvider
	{
	}

	/// <summary>Prints a DataGridView through the events of a PrintDocument.</summary>
	public class PrintingDataGridViewProvider : IPrintingDataGridViewProvider
	{
		private readonly bool _printColumnHeaders, _visibleRowsOnly, _visibleColumnsOnly;
		private readonly PrintBlock _title, _header, _footer;
		private int _nextRow, _pageNumber, _totalPages;

		private readonly DataGridView DataGridView;
		private readonly PrintDocument PrintDocument;

		private PrintingDataGridViewProvider(PrintDocument document, DataGridView grid, bool printColumnHeaders, bool visibleRowsOnly,
			bool visibleColumnsOnly, PrintBlock title, PrintBlock header, PrintBlock footer)
		{
			PrintDocument = document;
			DataGridView = grid;
			_printColumnHeaders = printColumnHeaders;
			_visibleRowsOnly = visibleRowsOnly;
			_visibleColumnsOnly = visibleColumnsOnly;
			_title = title;
			_header = header;
			_footer = footer;
			document.BeginPrint += Document_BeginPrint;
			document.PrintPage += Document_PrintPage;
		}

		public static IPrintingDataGridViewProvider Create(PrintDocument document, DataGridView grid, bool printColumnHeaders,
			bool visibleRowsOnly, bool visibleColumnsOnly, TitlePrintBlock title, PrintBlock header, PrintBlock footer)
		{
			return new PrintingDataGridViewProvider(document, grid, printColumnHeaders, visibleRowsOnly, visibleColumnsOnly, title, header, footer);
		}

		private List<DataGridViewColumn> Columns
		{
			get
			{
				return DataGridView.Columns.Cast<DataGridViewColumn>().Where(c => c.Visible || !_visibleColumnsOnly)
					.OrderBy(c => c.DisplayIndex).ToList();
			}
		}

		private List<DataGridViewRow> Rows
		{
			get
			{
				return DataGridView.Rows.Cast<DataGridViewRow>().Where(r => !r.IsNewRow && (r.Visible || !_visibleRowsOnly)).ToList();
			}
		}

		private void Document_BeginPrint(object sender, PrintEventArgs e)
		{
			_nextRow = 0;
			_pageNumber = 0;
			_totalPages = 0;
		}

		private void Document_PrintPage(object sender, PrintPageEventArgs e)
		{
			var metrics = DocumentMetrics.FromMarginBounds(e.MarginBounds);
			if (_pageNumber++ == 0)
			{
				// A dry run over the pages counts them, so each footer can say "of N".
				int row = 0, rowCount = Rows.Count;
				do
				{
					_totalPages++;
					row = LayOutPage(e.Graphics, metrics, row, null);
				} while (row < rowCount);
			}
			_nextRow = LayOutPage(e.Graphics, metrics, _nextRow, e.Graphics);
			e.HasMorePages = _nextRow < Rows.Count;
		}

		/// <summary>Places the blocks and as many rows as fit from firstRow on, drawing them when target is
		/// given. Returns the first row left for the next page; at least one row goes on each page.</summary>
		private int LayOutPage(Graphics g, DocumentMetrics metrics, int firstRow, Graphics target)
		{
			var codes = new Dictionary<CodeEnum, string>
			{
				{ CodeEnum.PageNumber, _pageNumber.ToString() },
				{ CodeEnum.TotalPages, _totalPages.ToString() }
			};
			float left = metrics.LeftMargin, top = metrics.TopMargin, bottom = top + metrics.PrintAbleHeight;
			top = PlaceBlock(_title, g, metrics, left, top, target, codes);
			top = PlaceBlock(_header, g, metrics, left, top, target, codes);
			if (_footer != null)
			{
				SizeF footerSize = _footer.GetSize(g, metrics);
				bottom -= footerSize.Height;
				_footer.Rectangle = new RectangleF(left, bottom, metrics.PrintAbleWidth, footerSize.Height);
				if (target != null) _footer.Draw(target, codes);
			}

			List<DataGridViewColumn> columns = Columns;
			float totalWidth = Math.Max(1, columns.Sum(c => c.Width));
			float scale = Math.Min(1f, metrics.PrintAbleWidth / totalWidth);
			Font font = DataGridView.Font;
			float rowHeight = g.MeasureString("Xg", font).Height + 4;
			if (_printColumnHeaders)
			{
				if (target != null)
					DrawRow(target, font, left, top, rowHeight, scale, columns, c => c.HeaderText, true);
				top += rowHeight;
			}
			List<DataGridViewRow> rows = Rows;
			int row = firstRow;
			while (row < rows.Count && (row == firstRow || top + rowHeight <= bottom))
			{
				DataGridViewRow gridRow = rows[row];
				if (target != null)
					DrawRow(target, font, left, top, rowHeight, scale, columns, c => Convert.ToString(gridRow.Cells[c.Index].FormattedValue), false);
				top += rowHeight;
				row++;
			}
			return row;
		}

		private static float PlaceBlock(PrintBlock block, Graphics g, DocumentMetrics metrics, float left, float top, Graphics target,
			Dictionary<CodeEnum, string> codes)
		{
			if (block == null) return top;
			SizeF size = block.GetSize(g, metrics);
			block.Rectangle = new RectangleF(left, top, metrics.PrintAbleWidth, size.Height);
			if (target != null) block.Draw(target, codes);
			return top + size.Height;
		}

		private static void DrawRow(Graphics g, Font font, float left, float top, float height, float scale, List<DataGridViewColumn> columns,
			Func<DataGridViewColumn, string> text, bool header)
		{
			float x = left;
			using (var format = new StringFormat { Trimming = StringTrimming.EllipsisCharacter, FormatFlags = StringFormatFlags.NoWrap, LineAlignment = StringAlignment.Center })
			{
				foreach (DataGridViewColumn column in columns)
				{
					var cell = new RectangleF(x, top, column.Width * scale, height);
					if (header) g.FillRectangle(Brushes.Gainsboro, cell);
					g.DrawRectangle(Pens.Gray, cell.X, cell.Y, cell.Width, cell.Height);
					g.DrawString(text(column) ?? "", font, Brushes.Black, RectangleF.Inflate(cell, -2, 0), format);
					x += cell.Width;
				}
			}
		}
	}
}
