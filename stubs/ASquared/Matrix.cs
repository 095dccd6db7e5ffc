// Plain stand-in for the ASquared library's Matrix (no registry serves it): a dense table of
// doubles; a one-argument index walks a vector (column or row) or the table row by row.
using System;
using System.Data;

namespace ASquared
{
    public class Matrix
    {
        private double[,] _table;

        public Matrix() : this(0, 0, 0.0) { }
        /// <summary>A column of n values.</summary>
        public Matrix(int n, double value) : this(n, 1, value) { }
        public Matrix(int rows, int cols, double value)
        {
            _table = new double[rows, cols];
            for (int i = 0; i < rows; i++)
                for (int j = 0; j < cols; j++) _table[i, j] = value;
        }
        /// <summary>A column holding the values.</summary>
        public Matrix(double[] values) : this(values.Length, 0.0)
        {
            for (int i = 0; i < values.Length; i++) _table[i, 0] = values[i];
        }
        public Matrix(double[,] table) { _table = table; }
        /// <summary>One row per data row; a cell that is not a number becomes NaN.</summary>
        public Matrix(DataTable data) : this(data.Rows.Count, data.Columns.Count, 0.0)
        {
            for (int i = 0; i < NumOfRows; i++)
                for (int j = 0; j < NumOfCols; j++)
                {
                    object cell = data.Rows[i][j];
                    try { _table[i, j] = Convert.ToDouble(cell); }
                    catch (Exception) { _table[i, j] = double.NaN; }
                }
        }

        public double[,] table { get { return _table; } set { _table = value; } }
        public int NumOfRows { get { return _table == null ? 0 : _table.GetLength(0); } }
        public int NumOfCols { get { return _table == null ? 0 : _table.GetLength(1); } }
        public int Length { get { return NumOfRows * NumOfCols; } }

        public double this[int row, int col]
        {
            get { return _table[row, col]; }
            set { _table[row, col] = value; }
        }

        public double this[int index]
        {
            get { return _table[index / NumOfCols, index % NumOfCols]; }
            set { _table[index / NumOfCols, index % NumOfCols] = value; }
        }

        public static implicit operator Matrix(double[] values) { return values == null ? null : new Matrix(values); }
        public static implicit operator double[](Matrix m) { return m == null ? null : m.To1DArray(); }

        public static Matrix operator +(Matrix a, Matrix b) { return Map(a, b, 1.0, 1.0); }
        public static Matrix operator -(Matrix a, Matrix b) { return Map(a, b, 1.0, -1.0); }
        public static Matrix operator *(double s, Matrix a) { return Map(a, a, s, 0.0); }
        public static Matrix operator /(Matrix a, double s) { return Map(a, a, 1.0 / s, 0.0); }

        // Element-wise sa*a + sb*b.
        private static Matrix Map(Matrix a, Matrix b, double sa, double sb)
        {
            if (a.NumOfRows != b.NumOfRows || a.NumOfCols != b.NumOfCols)
                throw new ArgumentException("Matrix sizes differ: " + a.NumOfRows + "x" + a.NumOfCols + " and " + b.NumOfRows + "x" + b.NumOfCols);
            Matrix m = new Matrix(a.NumOfRows, a.NumOfCols, 0.0);
            for (int i = 0; i < m.NumOfRows; i++)
                for (int j = 0; j < m.NumOfCols; j++) m._table[i, j] = sa * a._table[i, j] + sb * b._table[i, j];
            return m;
        }

        /// <summary>The largest absolute entry (0 when empty).</summary>
        public double Abs()
        {
            double max = 0;
            for (int i = 0; i < Length; i++) max = Math.Max(max, Math.Abs(this[i]));
            return max;
        }

        /// <summary>The Euclidean norm of all entries.</summary>
        public double Magnitude()
        {
            double sum = 0;
            for (int i = 0; i < Length; i++) sum += this[i] * this[i];
            return Math.Sqrt(sum);
        }

        /// <summary>Adds n rows of zeros.</summary>
        public void AppendRows(int n) { Resize(NumOfRows + n, NumOfCols); }

        /// <summary>Adds the rows of m below; an empty matrix takes m's width.</summary>
        public void AppendRows(Matrix m)
        {
            int row = NumOfRows;
            Resize(row + m.NumOfRows, Length == 0 ? m.NumOfCols : NumOfCols);
            for (int i = 0; i < m.NumOfRows; i++)
                for (int j = 0; j < m.NumOfCols; j++) _table[row + i, j] = m._table[i, j];
        }

        /// <summary>Adds n columns of zeros.</summary>
        public void AppendCols(int n) { Resize(NumOfRows, NumOfCols + n); }

        private void Resize(int rows, int cols)
        {
            double[,] t = new double[rows, cols];
            for (int i = 0; i < Math.Min(rows, NumOfRows); i++)
                for (int j = 0; j < Math.Min(cols, NumOfCols); j++) t[i, j] = _table[i, j];
            _table = t;
        }

        public Matrix GetCol(int col)
        {
            Matrix m = new Matrix(NumOfRows, 0.0);
            for (int i = 0; i < NumOfRows; i++) m._table[i, 0] = _table[i, col];
            return m;
        }

        /// <summary>The entries row by row.</summary>
        public double[] To1DArray()
        {
            double[] a = new double[Length];
            for (int i = 0; i < a.Length; i++) a[i] = this[i];
            return a;
        }

        public Matrix Copy() { return new Matrix(_table == null ? null : (double[,])_table.Clone()); }
    }
}
