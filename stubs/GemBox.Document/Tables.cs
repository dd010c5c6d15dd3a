// Stand-in for GemBox.Document.Tables (no registry serves it): tables as 033 and 036 build them.
using System.Collections.Generic;
using System.Linq;

namespace GemBox.Document.Tables
{
    public enum TableWidthUnit { Auto, Point, Percentage }

    public class TableWidth
    {
        public double Value { get; }
        public TableWidthUnit Unit { get; }
        public TableWidth(double value, TableWidthUnit unit) { Value = value; Unit = unit; }
        internal double Resolve(double of) => Unit == TableWidthUnit.Point ? Value : Unit == TableWidthUnit.Percentage ? of * Value / 100 : 0;
    }

    public class Table : Block
    {
        internal List<double> Grid = new List<double>();

        public Table(DocumentModel document) : base(document) { }
        public Table(DocumentModel document, int rowCount, int columnCount) : base(document)
        {
            for (int r = 0; r < rowCount; r++)
            {
                var row = new TableRow(document);
                for (int c = 0; c < columnCount; c++) row.Cells.Add(new TableCell(document));
                Rows.Add(row);
            }
        }

        public List<TableRow> Rows { get; } = new List<TableRow>();
        public TableFormat TableFormat { get; } = new TableFormat();
        internal override IEnumerable<Element> Children => Rows;

        /// <summary>One column per grid column or cell, whichever is more; widths in points from the file's grid.</summary>
        public List<TableColumn> Columns => Enumerable.Range(0, System.Math.Max(Grid.Count, Rows.Count == 0 ? 0 : Rows.Max(r => r.Cells.Count)))
            .Select(i => new TableColumn { PreferredWidth = i < Grid.Count ? Grid[i] : 0 }).ToList();
    }

    /// <summary>
    /// Table.Columns builds new TableColumn objects on every read, so a PreferredWidth set on one
    /// is lost in this stub, whereas GemBox keeps a column collection on the table and the change
    /// sticks.
    /// </summary>
    public class TableColumn { public double PreferredWidth { get; set; } }

    public class TableFormat
    {
        TableStyle style;
        public bool AutomaticallyResizeToFitContents { get; set; } = true;
        public TableWidth PreferredWidth { get; set; }
        public TableStyle Style => style ?? (style = new TableStyle());
        public TableBorders Borders { get; } = new TableBorders();
        internal bool HasBorders => !Borders.Cleared && !(style?.TableFormat.Borders.Cleared ?? false);
    }

    public class TableStyle { public TableFormat TableFormat { get; } = new TableFormat(); }

    public class TableBorders
    {
        internal bool Cleared;
        public void ClearBorders() => Cleared = true;
    }

    public class TableRow : Element
    {
        public TableRow(DocumentModel document) : base(document) { }
        public List<TableCell> Cells { get; } = new List<TableCell>();
        public TableRowFormat RowFormat { get; } = new TableRowFormat();
        internal override IEnumerable<Element> Children => Cells;
    }

    public class TableRowFormat { public bool AllowBreakAcrossPages { get; set; } = true; }

    public class TableCell : Element
    {
        public TableCell(DocumentModel document) : base(document) { }
        public List<Block> Blocks { get; } = new List<Block>();
        public TableCellFormat CellFormat { get; private set; } = new TableCellFormat();
        internal override IEnumerable<Element> Children => Blocks;

        /// <summary>
        /// Only the preferred width is copied, and only paragraphs are cloned while other blocks
        /// stay shared with the source cell; GemBox's Clone(true) copies all cell formatting and
        /// deep-clones every child block.
        /// </summary>
        public TableCell Clone(bool cloneChildren)
        {
            var cell = new TableCell(Document) { CellFormat = new TableCellFormat { PreferredWidth = CellFormat.PreferredWidth } };
            if (cloneChildren) cell.Blocks.AddRange(Blocks.Select(b => b is Paragraph p ? p.Clone() : b));
            return cell;
        }
    }

    public class TableCellFormat
    {
        public TableWidth PreferredWidth { get; set; }
        public void ClearFormatting() => PreferredWidth = null;
    }
}
