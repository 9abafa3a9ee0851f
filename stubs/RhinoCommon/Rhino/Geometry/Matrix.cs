// Stand-in for the host's dense matrix of any size: real arithmetic.
using System;

namespace Rhino.Geometry
{
  public class Matrix : IDisposable
  {
    double[,] m_values;

    public Matrix(int rowCount, int columnCount)
    {
      if (rowCount < 0 || columnCount < 0) throw new ArgumentOutOfRangeException();
      m_values = new double[rowCount, columnCount];
    }
    public Matrix(Transform xform) : this(4, 4)
    {
      for (int r = 0; r < 4; r++) for (int c = 0; c < 4; c++) m_values[r, c] = xform[r, c];
    }

    public int RowCount => m_values.GetLength(0);
    public int ColumnCount => m_values.GetLength(1);
    public bool IsSquare => RowCount > 0 && RowCount == ColumnCount;
    public bool IsValid => RowCount > 0 && ColumnCount > 0;
    public bool IsRowOrthogonal => IsOrthogonal(false, false);
    public bool IsRowOrthoNormal => IsOrthogonal(false, true);
    public bool IsColumnOrthogonal => IsOrthogonal(true, false);
    public bool IsColumnOrthoNormal => IsOrthogonal(true, true);

    public double this[int row, int column]
    {
      get { return m_values[row, column]; }
      set { m_values[row, column] = value; }
    }

    public Matrix Duplicate() { var m = new Matrix(RowCount, ColumnCount); m.m_values = (double[,])m_values.Clone(); return m; }
    /// <summary>
    /// Does nothing in this stub, whose values live in a managed array; RhinoCommon's Matrix wraps
    /// a native matrix that Dispose releases.
    /// </summary>
    public void Dispose() { }

    public void Zero() { Array.Clear(m_values, 0, m_values.Length); }
    public void SetDiagonal(double value)
    {
      Zero();
      for (int i = 0; i < Math.Min(RowCount, ColumnCount); i++) m_values[i, i] = value;
    }
    public void Scale(double s) { for (int r = 0; r < RowCount; r++) for (int c = 0; c < ColumnCount; c++) m_values[r, c] *= s; }

    public bool Transpose()
    {
      var t = new double[ColumnCount, RowCount];
      for (int r = 0; r < RowCount; r++) for (int c = 0; c < ColumnCount; c++) t[c, r] = m_values[r, c];
      m_values = t;
      return true;
    }
    public bool SwapRows(int rowA, int rowB)
    {
      if (rowA < 0 || rowB < 0 || rowA >= RowCount || rowB >= RowCount) return false;
      for (int c = 0; c < ColumnCount; c++) { var t = m_values[rowA, c]; m_values[rowA, c] = m_values[rowB, c]; m_values[rowB, c] = t; }
      return true;
    }
    public bool SwapColumns(int columnA, int columnB)
    {
      if (columnA < 0 || columnB < 0 || columnA >= ColumnCount || columnB >= ColumnCount) return false;
      for (int r = 0; r < RowCount; r++) { var t = m_values[r, columnA]; m_values[r, columnA] = m_values[r, columnB]; m_values[r, columnB] = t; }
      return true;
    }

    /// <summary>Inverts a square matrix in place by Gauss-Jordan elimination; false when singular.</summary>
    public bool Invert(double zeroTolerance)
    {
      if (!IsSquare) return false;
      int n = RowCount;
      var a = (double[,])m_values.Clone();
      var inv = new double[n, n];
      for (int i = 0; i < n; i++) inv[i, i] = 1.0;
      for (int col = 0; col < n; col++)
      {
        int pivot = col;
        for (int r = col + 1; r < n; r++) if (Math.Abs(a[r, col]) > Math.Abs(a[pivot, col])) pivot = r;
        if (Math.Abs(a[pivot, col]) <= zeroTolerance) return false;
        if (pivot != col)
          for (int c = 0; c < n; c++)
          {
            var t = a[pivot, c]; a[pivot, c] = a[col, c]; a[col, c] = t;
            t = inv[pivot, c]; inv[pivot, c] = inv[col, c]; inv[col, c] = t;
          }
        double d = a[col, col];
        for (int c = 0; c < n; c++) { a[col, c] /= d; inv[col, c] /= d; }
        for (int r = 0; r < n; r++)
        {
          if (r == col) continue;
          double f = a[r, col];
          if (f == 0) continue;
          for (int c = 0; c < n; c++) { a[r, c] -= f * a[col, c]; inv[r, c] -= f * inv[col, c]; }
        }
      }
      m_values = inv;
      return true;
    }

    bool IsOrthogonal(bool columns, bool normal)
    {
      int count = columns ? ColumnCount : RowCount, len = columns ? RowCount : ColumnCount;
      for (int i = 0; i < count; i++)
        for (int j = i; j < count; j++)
        {
          double dot = 0;
          for (int k = 0; k < len; k++) dot += columns ? m_values[k, i] * m_values[k, j] : m_values[i, k] * m_values[j, k];
          double expected = i == j ? (normal ? 1.0 : dot) : 0.0;
          if (i == j && !normal) { if (dot == 0) return false; continue; }
          if (Math.Abs(dot - expected) > RhinoMath.SqrtEpsilon) return false;
        }
      return true;
    }

    public static Matrix operator *(Matrix a, Matrix b)
    {
      if (a.ColumnCount != b.RowCount) throw new ArgumentException("Matrix sizes do not match.");
      var m = new Matrix(a.RowCount, b.ColumnCount);
      for (int r = 0; r < a.RowCount; r++)
        for (int c = 0; c < b.ColumnCount; c++)
        {
          double s = 0;
          for (int k = 0; k < a.ColumnCount; k++) s += a.m_values[r, k] * b.m_values[k, c];
          m.m_values[r, c] = s;
        }
      return m;
    }
    public static Matrix operator +(Matrix a, Matrix b)
    {
      if (a.RowCount != b.RowCount || a.ColumnCount != b.ColumnCount) throw new ArgumentException("Matrix sizes do not match.");
      var m = new Matrix(a.RowCount, a.ColumnCount);
      for (int r = 0; r < a.RowCount; r++) for (int c = 0; c < a.ColumnCount; c++) m.m_values[r, c] = a.m_values[r, c] + b.m_values[r, c];
      return m;
    }
  }
}
