/*
 * Two helpers for names wrapped in marker strings, such as "<Name>". One walks through a source
 * and returns each marked name in turn, and the other replaces every marked occurrence of one
 * name. When the second marker is null or empty, the first marker is used for both ends.
 */
using System;

namespace PropPublisher
{
    internal static class StringFunctions
    {
        /// <summary>
        /// Returns the text between the next opening marker at or after nStart and the following
        /// closing marker, then moves nStart past it. When no opening marker remains, nStart
        /// becomes 0 and "" is returned, which callers use as the end signal. Example:
        /// "&lt;A&gt;x&lt;B&gt;" read from 0 returns "A" with nStart 3, then "B" with 7, then ""
        /// with 0. Any exception is swallowed and "" is returned.
        /// </summary>
        public static string sGetNamedSubString(ref int nStart, string sSource, string sMarkerChar1, string sMarkerChar2 = "")
        {
            string subString = "";
            if (string.IsNullOrEmpty(sMarkerChar2))
            {
                sMarkerChar2 = sMarkerChar1;
            }

            try
            {
                int startPos = sSource.IndexOf(sMarkerChar1, nStart);
                int endPos = 0;
                if (startPos >= 0)
                {
                    endPos = sSource.IndexOf(sMarkerChar2, startPos + 1);
                    if (endPos == -1)
                    {
                        endPos = sSource.Length - 1;
                    }

                    nStart = endPos + 1;
                }
                else
                {
                    nStart = 0;
                }

                if (startPos >= 0 && endPos >= 0)
                {
                    subString = sSource.Substring(startPos + 1, endPos - startPos - 1);
                }
            }
            catch (Exception)
            {
            }

            return subString;
        }

        /// <summary>
        /// Names are compared exactly, including letter case. Example: replacing "A" with "1" in
        /// "&lt;A&gt;-&lt;B&gt;-&lt;A&gt;" gives "1-&lt;B&gt;-1".
        /// </summary>
        public static string sReplaceNamedSubString(string sSource, string sReplName, string sNewString, string sMarkerChar1, string sMarkerChar2 = "")
        {
            string result = sSource;
            string endMarker;
            string name;
            int endPos;
            if (string.IsNullOrEmpty(sMarkerChar2))
            {
                endMarker = sMarkerChar1;
            }
            else
            {
                endMarker = sMarkerChar2;
            }

            int startPos = result.IndexOf(sMarkerChar1);
            if (startPos >= 0)
            {
                endPos = result.IndexOf(endMarker, startPos + 1);
            }
            else
            {
                endPos = -1;
            }

            while (startPos >= 0 && endPos >= 0)
            {
                name = result.Substring(startPos + 1, endPos - startPos - 1);
                if (name == sReplName)
                {
                    result = result.Substring(0, startPos) + sNewString + result.Substring(endPos + 1);
                    // The search goes on after the inserted text, so a new value that itself
                    // contains "<name>" is not replaced again.
                    endPos = startPos + sNewString.Length - 1;
                }

                startPos = result.IndexOf(sMarkerChar1, endPos + 1);
                if (startPos >= 0)
                {
                    endPos = result.IndexOf(endMarker, startPos + 1);
                }
            }

            return result;
        }
    }
}
