/*
 * Helpers that fit text into a width. One counts characters and adds a leading '..'; the others
 * measure pixels with TextRenderer (GDI) or Graphics (GDI+). Every method cuts from the start of
 * the string, so the end, such as a file name, stays visible.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace JaldaRel.Helpers
{
    public static class StringWrap
    {
        public static SizeF MeasureString(Graphics g, string s, Font f)
        {
            return g.MeasureString(s, f);
        }

        public static string TruncateString(string str, int length)
        {
            if (str.Length > length)
            {
                // Keeps the last length characters and prefixes two dots, so the result is length
                // + 2 characters long: 'C:\folder\file.pst' with length 8 gives '..file.pst'.
                str = ".." + str.Remove(0, str.Length - length);
            }
            return str;
        }

        /// <summary>
        /// Drops one leading character per pass and re-measures the whole string until its width is
        /// at most length pixels; no ellipsis is added.
        /// </summary>
        public static string ShortenString(string s, int length, Font f)
        {
            while (TextRenderer.MeasureText(s, f).Width > length)
            {
                s = s.Substring(1, s.Length - 1);
            }
            return s;
        }

        public static string ShortenString(string s, int length, Font f, Graphics g)
        {
            // Same loop with GDI+ measurement. ToSize truncates the fractional width, so a width
            // of 100.9 counts as 100.
            while (g.MeasureString(s, f).ToSize().Width > length)
            {
                s = s.Substring(1, s.Length - 1);
            }
            return s;
        }
    }
}
