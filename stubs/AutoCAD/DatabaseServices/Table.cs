// Stand-in for AutoCAD's table entity (Autodesk.AutoCAD.DatabaseServices.Table) and its table styles:
// rows, columns and cells (text or a block) kept in memory.
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class TableStyle : DBObject
    {
        public string Name { get; set; }
    }

    public class Cell
    {
        public string TextString { get; set; } = "";
        public double? TextHeight { get; set; }
        public ObjectId BlockTableRecordId { get; set; }
        public double? BlockScale { get; set; }
    }

    public class Row { public double Height { get; set; } = 1; }
    public class Column { public double Width { get; set; } = 5; }

    public class CellRange
    {
        private readonly Table _t;
        internal CellRange(Table t) { _t = t; }
        public Cell this[int row, int column] => _t.CellList[row][column];
    }

    public class Table : Entity
    {
        internal List<List<Cell>> CellList = new List<List<Cell>>();
        private List<Row> _rows = new List<Row>();
        private List<Column> _columns = new List<Column>();
        public Table() { Cells = new CellRange(this); }
        public Point3d Position { get; set; }
        public ObjectId TableStyle { get; set; }
        public int NumRows => _rows.Count;
        public int NumColumns => _columns.Count;
        public IList<Row> Rows => _rows;
        public IList<Column> Columns => _columns;
        public CellRange Cells { get; private set; }
        public void SetSize(int rows, int columns)
        {
            _columns = Enumerable.Range(0, columns).Select(i => new Column()).ToList();
            _rows = new List<Row>(); CellList = new List<List<Cell>>();
            InsertRows(0, 1, rows);
        }
        public void InsertRows(int row, double height, int rows)
        {
            for (int i = 0; i < rows; i++)
            {
                _rows.Insert(row, new Row { Height = height });
                CellList.Insert(row, _columns.Select(c => new Cell()).ToList());
            }
        }
        public void DeleteRows(int row, int rows) { _rows.RemoveRange(row, rows); CellList.RemoveRange(row, rows); }
        /// <summary>
        /// GenerateLayout does nothing in this stub, whereas AutoCAD's recomputes the table's row
        /// and column layout.
        /// </summary>
        public void GenerateLayout() { }
        internal override IEnumerable<Point3d> ExtentPoints()
        {
            yield return Position;
            yield return Position + new Vector3d(_columns.Sum(c => c.Width), -_rows.Sum(r => r.Height), 0);
        }
        /// <summary>
        /// Only Position passes through the matrix here, so rotation and scale never reach the
        /// table, unlike AutoCAD, which transforms the whole entity.
        /// </summary>
        public override void TransformBy(Matrix3d m) => Position = Position.TransformBy(m);
        internal override void CloneChildren() { Cells = new CellRange(this); CellList = CellList.Select(r => r.Select(c => new Cell { TextString = c.TextString, TextHeight = c.TextHeight, BlockTableRecordId = c.BlockTableRecordId, BlockScale = c.BlockScale }).ToList()).ToList(); _rows = _rows.ToList(); _columns = _columns.ToList(); }
    }
}
