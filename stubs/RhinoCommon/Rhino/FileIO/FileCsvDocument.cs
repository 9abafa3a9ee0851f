// Stand-in for the host's comma-separated values document: a header and rows of cells, written as CSV.
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

namespace Rhino.FileIO
{
  public class FileCsvDocument
  {
    readonly List<string[]> m_rows = new List<string[]>();
    public FileCsvDocument(IEnumerable<string> header) { Header = header?.ToArray() ?? new string[0]; }
    public string[] Header { get; }
    public int RowCount => m_rows.Count;
    public string[] GetRow(int row) { return m_rows[row]; }
    /// <summary>Sets the cells of the row; rows past the end are added (empty ones fill any gap).</summary>
    public void SetRow(int row, IEnumerable<string> cells)
    {
      while (m_rows.Count <= row) m_rows.Add(new string[0]);
      m_rows[row] = cells?.ToArray() ?? new string[0];
    }
    /// <summary>Writes the header and the rows; a cell holding the delimiter, a quote or a line break is quoted.</summary>
    public void Save(string path)
    {
      var sb = new StringBuilder();
      foreach (var row in new[] { Header }.Concat(m_rows))
        sb.Append(string.Join(",", row.Select(Quote))).Append("\r\n");
      File.WriteAllText(path, sb.ToString(), new UTF8Encoding(false));
    }
    static string Quote(string cell)
    {
      cell = cell ?? string.Empty;
      return cell.IndexOfAny(new[] { ',', '"', '\r', '\n' }) >= 0 ? "\"" + cell.Replace("\"", "\"\"") + "\"" : cell;
    }
  }
}
