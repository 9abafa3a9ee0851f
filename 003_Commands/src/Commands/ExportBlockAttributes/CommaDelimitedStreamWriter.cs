/*
 * Writes rows of delimited text to a stream or file, quoting a field only when it contains the
 * delimiter, the quote character, or a line break, and doubling any quotes inside it. Delimiter
 * and Quote live in the special-character array itself, so changing either also changes which
 * characters force quoting.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Commands.Commands.ExportBlockAttributes
{
  internal class CommaDelimitedStreamWriter : IDisposable
  {
    private readonly char[] m_special_chars = new char[] { ',', '"', '\r', '\n' };
    private readonly StreamWriter m_writer;
    private string m_one_quote;
    private string m_two_quotes;
    private string m_quote_format;

    public char Delimiter
    {
      get { return m_special_chars[0]; }
      set { m_special_chars[0] = value; }
    }

    public char Quote
    {
      get { return m_special_chars[1]; }
      set { m_special_chars[1] = value; }
    }

    public CommaDelimitedStreamWriter(Stream stream)
    {
      m_writer = new StreamWriter(stream);
    }

    public CommaDelimitedStreamWriter(string path)
    {
      m_writer = new StreamWriter(path);
    }

    /// <summary>
    /// The row is written exactly as given, with no quoting or escaping.
    /// </summary>
    public void WriteLine(string row)
    {
      m_writer.WriteLine(row);
    }

    public void WriteLine(IEnumerable<string> columns)
    {
      var arr = columns.ToArray();
      // An empty column set writes nothing, not even a line break.
      if (arr.Length == 0)
        return;
      // The cached quote strings are built on the first call and rebuilt whenever Quote has
      // changed since.
      if (m_one_quote == null || m_one_quote[0] != Quote)
      {
        m_one_quote = $"{Quote}";
        m_two_quotes = $"{Quote}{Quote}";
        // The doubled braces leave a literal {0} placeholder, giving a format like "{0}" for the
        // Write call below.
        m_quote_format = $"{Quote}{{0}}{Quote}";
      }
      for (var i = 0; i < arr.Length; i++)
      {
        if (i > 0)
          m_writer.Write(Delimiter);
        if (arr[i].IndexOfAny(m_special_chars) == -1)
          m_writer.Write(arr[i]);
        else
          m_writer.Write(m_quote_format, arr[i].Replace(m_one_quote, m_two_quotes));
      }
      m_writer.WriteLine();
    }

    public void Close()
    {
      m_writer.Close();
    }

    public void Dispose()
    {
      m_writer.Dispose();
    }
  }
}
