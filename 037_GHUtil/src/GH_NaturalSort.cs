using System;
using System.Collections.Generic;
namespace GH_Util
{
    // <summary>
    // Compares two strings using natural sorting conventions.  This sorts
    // numbers within strings more intuitively than most other sorting
    // methods.
    // </summary>
    public class GH_NaturalComparer : IComparer<String>
    {
        #region IComparer<string> Members

        /// <summary>
        /// Nulls sort before any string; two nulls are equal.
        /// </summary>
        Int32 IComparer<String>.Compare(String x, String y)
        {
            if ((x == null) && (y == null))
                return 0;
            if (x == null)
                return -1;
            if (y == null)
                return 1;

            return GH_NaturalStringComparer.Compare(x, y);
        }

        #endregion
    }

    // <summary>
    // Represents a natural string comparer that knows how to sort based on
    // numbers appearing within a string rather than plain ascii sorting.
    // For example, file1, file2, file10 will get sorted in that order by
    // the string comparer, where the normal sort algorithm will sort
    // the 10th element before the 2nd element.
    // </summary>
    // <remarks>
    // This natural string comparer ignores leading zeros when comparing
    // the magnitude of numbers.
    // </remarks>
    public class GH_NaturalStringComparer
    {
        /// <summary>
        /// Empty strings sort before non-empty ones. Letters compare case-insensitively, so "abc"
        /// and "ABC" are equal, and digit runs compare by value.
        /// </summary>
        public static Int32 Compare(String s1, String s2)
        {
            if ((s1 == null) && (s2 == null))
                return 0;
            if (s1 == null)
                return -1;
            if (s2 == null)
                return 1;
            if (s1.Equals(String.Empty) && s2.Equals(String.Empty))
                return 0;
            if (s1.Equals(String.Empty))
                return -1;
            if (s2.Equals(String.Empty))
                return 1;

            // A string starting with a symbol or space sorts before one starting with a letter or
            // digit, whatever follows.
            Boolean s1_isLetterOrDigit = Char.IsLetterOrDigit(s1, 0);
            Boolean s2_isLetterOrDigit = Char.IsLetterOrDigit(s2, 0);

            if (s1_isLetterOrDigit && !s2_isLetterOrDigit) return 1;
            if (!s1_isLetterOrDigit && s2_isLetterOrDigit) return -1;

            Int32 c_id1 = 0;
            Int32 c_id2 = 0;
            Int32 compareResult = 0;

            while ((c_id1 < s1.Length) && (c_id2 < s2.Length))
            {
                // At each position a digit sorts before a letter or symbol, and a symbol before a
                // letter.
                Boolean isDigit1 = Char.IsDigit(s1, c_id1);
                Boolean isDigit2 = Char.IsDigit(s2, c_id2);

                if (!isDigit1 && !isDigit2)
                {
                    Boolean isLetter1 = Char.IsLetter(s1, c_id1);
                    Boolean isLetter2 = Char.IsLetter(s2, c_id2);

                    if ((isLetter1 && isLetter2) || (!isLetter1 && !isLetter2))
                    {
                        if (isLetter1 && isLetter2)
                        {
                            // Uses the current culture's lowercase mapping.
                            compareResult = char.ToLower(s1[c_id1]).CompareTo(char.ToLower(s2[c_id2]));
                        }
                        else
                        {
                            // Other characters compare by UTF-16 code unit.
                            compareResult = s1[c_id1].CompareTo(s2[c_id2]);
                        }

                        if (compareResult != 0) return compareResult;
                    }
                    else if (!isLetter1 && isLetter2) return -1;
                    else if (isLetter1 && !isLetter2) return 1;
                }
                else if (isDigit1 && isDigit2)
                {
                    // CompareNum leaves each index on the last digit of its run, so the increments
                    // below step past it.
                    compareResult = CompareNum(s1, ref c_id1, s2, ref c_id2);

                    if (compareResult != 0) return compareResult;
                }
                else if (isDigit1) return -1;
                else if (isDigit2) return 1;

                c_id1++;
                c_id2++;

                // When one string runs out first, the shorter sorts first: "file" before "file1".
                if ((c_id1 >= s1.Length) && (c_id2 >= s2.Length))
                {
                    return 0;
                }
                else if (c_id1 >= s1.Length)
                {
                    return -1;
                }
                else if (c_id2 >= s2.Length)
                {
                    return 1;
                }
            }

            return 0;
        }

        /// <summary>
        /// Longer numbers, ignoring leading zeros, are larger. Equal lengths compare digit by
        /// digit, and ties go to the run with more leading zeros. Example: "9" before "10".
        /// </summary>
        private static Int32 CompareNum(String text0, ref Int32 index0, String text1, ref Int32 index1)
        {
            Int32 scanEnd0 = index0;
            Int32 scanEnd1 = index1;
            Int32 nonzeroStart0 = index0;
            Int32 nonzeroStart1 = index1;

            // Scan to end of numbers
            ScanNumEnd(text0, index0, ref scanEnd0, ref nonzeroStart0);
            ScanNumEnd(text1, index1, ref scanEnd1, ref nonzeroStart1);

            // start0 keeps the run's start before index0 moves to its last digit.
            Int32 start0 = index0;
            index0 = scanEnd0 - 1;
            Int32 start1 = index1;
            index1 = scanEnd1 - 1;

            // Compare lengths of numbers without leading zeros
            Int32 len0 = scanEnd0 - nonzeroStart0;
            Int32 len1 = scanEnd1 - nonzeroStart1;

            if (len0 == len1)
            {
                // If equal, compare
                Int32 result;
                for (Int32 i0 = nonzeroStart0, i1 = nonzeroStart1; i0 <= index0; i0++, i1++)
                {
                    result = text0[i0].CompareTo(text1[i1]);
                    if (result != 0)
                        return result;
                }
            }
            else if (len0 < len1)
            {
                // If the first is shorter, assume it's smaller.
                return -1;
            }
            else if (len0 > len1)
            {
                // If the second is shorter, assume it's smaller.
                return 1;
            }

            // If equal, the one with more leading zeros comes first
            Int32 zeros0 = nonzeroStart0 - start0;
            // Example: "007" against "7" gives zeros 2 and 0, so "007" sorts first.
            Int32 zeros1 = nonzeroStart1 - start1;
            if (zeros0 == zeros1)
            {
                // If the number ofleading zeros is the same, then do
                // nothing as the strings are equal.
            }
            else if (zeros0 < zeros1)
            {
                // If the first has fewer leading zeros, then the first is
                // greater than the second.
                return 1;
            }
            else
            {
                return -1;
            }

            // We are completely equal
            return 0;
        }

        // Scans the end of a number sequence.  Sets the end index
        // to the first character after the number.  Sets the nonzeroStart
        // to where the actual number (without leading zeros) start.
        private static void ScanNumEnd(String text, Int32 start, ref Int32 end, ref Int32 nonzeroStart)
        {
            nonzeroStart = start;
            end = start;

            Boolean countLeadingZeros = true;
            // Expects text[start] to be a digit. A run of only zeros leaves nonzeroStart equal to
            // end, so "0" and "00" have length 0 and are ordered by their zeros.
            while (Char.IsDigit(text, end))
            {
                if (countLeadingZeros && text[end].Equals('0'))
                {
                    nonzeroStart++;
                }
                else
                {
                    countLeadingZeros = false;
                }

                end++;

                // Stops at the string's end, since Char.IsDigit would throw on an index past it.
                if (end >= text.Length) return;
            }
        }
    }
}
