// Stand-in for the commercial FlexCell grid, which can't be had here: only the members that
// 027_WELVAVEXPlanLealtad calls (TConfiguracion.Configura_Grid). It keeps the column settings and
// cell texts it is given; it draws nothing.

using System.Collections.Generic;

namespace FlexCell
{
    public enum AlignmentEnum
    {
    }

    public enum MaskEnum
    {
        flexMaskDecimal
    }

    public enum CellTypeEnum
    {
        flexCellTypeNone
    }

    public class Column
    {
        public bool Visible { get; set; }
        public short Width { get; set; }
        public MaskEnum Mask { get; set; }
        public AlignmentEnum Alignment { get; set; }
        public CellTypeEnum CellType { get; set; }
        public bool Locked { get; set; }
        public int DecimalLength { get; set; }
    }

    public class Cell
    {
        public string Text { get; set; }
    }

    public class Grid
    {
        private readonly List<Column> _Columns = new List<Column>();
        private readonly Dictionary<long, Cell> _Cells = new Dictionary<long, Cell>();

        public int Cols
        {
            get { return _Columns.Count; }
            set
            {
                while (_Columns.Count < value) _Columns.Add(new Column());
                if (_Columns.Count > value) _Columns.RemoveRange(value, _Columns.Count - value);
            }
        }

        public Column Column(int Col)
        {
            return _Columns[Col];
        }

        public Cell Cell(int Row, int Col)
        {
            long Key = ((long)Row << 32) | (uint)Col;
            Cell Found;
            if (!_Cells.TryGetValue(Key, out Found))
            {
                Found = new Cell();
                _Cells[Key] = Found;
            }
            return Found;
        }
    }
}
