using System;
using System.IO;
using System.Linq;
using System.Collections.Generic;

namespace Commands.Commands.ExportBlockAttributes
{
  /// <summary>
  /// This is essentially a simplier StreamWriter, but with customizble
  /// delimiter and quote characters.
  ///
  /// This class only support writing, not reading.
  /// </summary>
  class CommonDelimitedStreamWriter : IDisposable
  {
    public CommonDelimitedStreamWriter(Stream stream)
    {
      m_writer = new StreamWriter(stream);
    }

    public CommonDelimitedStreamWriter(string path)
    {
      m_writer = new StreamWriter(path);
    }

    readonly StreamWriter m_writer;

    /// <summary>
    /// Writes an entire line directly. This function assumes the string being written
    /// has been properly delimited and quoted, and needs no further processing.
    /// </summary>
    /// <param name="row">Full string being written</param>
    public void WriteLine(string row)
    {
      m_writer.WriteLine(row);
    }

    string m_one_quote;
    string m_two_quotes;
    string m_quote_format;

    /// <summary>
    /// Character(s) that will be written between columns.
    /// </summary>
    public char Delimiter
    {
      get => m_special_chars[0];
      set
      {
        m_special_chars[0] = value;
      }
    }
    /// <summary>
    /// Character(s) that be written around column values if the value contains
    /// any of the characters in <see cref="m_special_chars"/>.
    /// </summary>
    public char Quote
    {
      get => m_special_chars[1];
      set
      {
        m_special_chars[1] = value;
      }
    }

    /// <summary>
    /// Index 0 is the delimiter and 1 the quote; the line breaks stay fixed. Any of the four in a
    /// value forces quoting.
    /// </summary>
    readonly char[] m_special_chars = new[] { ',', '"', '\r', '\n' };

    /// <summary>
    /// Writes out an enumerable collection of <c>strings</c> in the correct order and
    /// delimiting any fields if necessary.
    /// </summary>
    /// <param name="columns">An enumerable collection delimited by <c>string</c> characters.</param>
    public void WriteLine(IEnumerable<string> columns)
    {
      // acquired an array from the collection of <c>strings</c>.
      var items = columns.ToArray();

      // If there are no items, return.
      if (items.Length == 0) return;

      // if the quote character should change, update
      if (m_one_quote == null || m_one_quote[0] != Quote)
      {
        m_one_quote = string.Format("{0}", Quote);
        m_two_quotes = string.Format("{0}{1}", Quote, Quote);
        // The doubled braces survive as a literal {0} placeholder between the two quote
        // characters.
        m_quote_format = string.Format("{0}{{0}}{1}", Quote, Quote);
      }

      // write out the comma delimited values
      for (int i = 0; i < items.Length; i++)
      {
        if (i > 0) m_writer.Write(Delimiter);
        // Example: with defaults, a"b becomes "a""b", while plain text is written as-is.
        if (items[i].IndexOfAny(m_special_chars) == -1)
          m_writer.Write(items[i]);
        else
          m_writer.Write(m_quote_format, items[i].Replace(m_one_quote, m_two_quotes));
      }
      // Row terminator uses the StreamWriter's newline, which itself contains \r\n characters that
      // would be quoted inside values.
      m_writer.WriteLine();
    }

    /// <summary>
    /// Closing also closes the underlying stream, including one passed to the Stream constructor.
    /// </summary>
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
