using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Runtime.CompilerServices;

namespace PropPublisher
{
    [StandardModule]
    internal sealed class StringFunctions
    {
        /// <summary>
        /// Returns the text between the next start marker at or after nStart and the following end
        /// marker, and moves nStart past that end marker. nStart becomes 0 when no start marker is
        /// left, and callers loop until then. Example: "a&lt;x&gt;b" with nStart 0 gives "x" and
        /// nStart 4.
        /// </summary>
        public static string sGetNamedSubString(ref int nStart, string sSource, string sMarkerChar1, string sMarkerChar2 = "")
        {
            string text = "";
            if (Operators.CompareString(sMarkerChar2, "", false) == 0)
            {
                sMarkerChar2 = sMarkerChar1;
            }

            try
            {
                int num = sSource.IndexOf(sMarkerChar1, nStart);
                int num2 = 0;
                if (num >= 0)
                {
                    num2 = sSource.IndexOf(sMarkerChar2, checked(num + 1));
                    if (num2 == -1)
                    {
                        // With no closing marker, the text runs to the second-last character, and
                        // the last character is left out.
                        num2 = checked(sSource.Length - 1);
                    }

                    nStart = checked(num2 + 1);
                }
                else
                {
                    nStart = 0;
                }

                if (num >= 0 & num2 >= 0)
                {
                    text = checked(sSource.Substring(num + 1, num2 - num - 1));
                }
            }
            catch (Exception projectError)
            {
                ProjectData.SetProjectError(projectError);
                Exception ex = projectError;
                ProjectData.ClearProjectError();
            }

            return text;
        }

        /// <summary>
        /// Replaces every marked segment whose inner text equals sReplName exactly, including the
        /// markers. The comparison is case-sensitive.
        /// </summary>
        public static string sReplaceNamedSubString(string sSource, string sReplName, string sNewString, string sMarkerChar1, string sMarkerChar2 = "")
        {
            string text = sSource;
            string text2;
            string text3;
            int num2;
            if (Operators.CompareString(sMarkerChar2, "", false) == 0)
            {
                text2 = sMarkerChar1;
            }
            else
            {
                text2 = sMarkerChar2;
            }

            int num = text.IndexOf(sMarkerChar1);
            if (num >= 0)
            {
                num2 = text.IndexOf(text2, checked(num + 1));
            }
            else
            {
                num2 = -1;
            }

            while (num >= 0 & num2 >= 0)
            {
                text3 = checked(text.Substring(num + 1, num2 - num - 1));
                if (Operators.CompareString(text3, sReplName, false) == 0)
                {
                    text = text.Substring(0, num) + sNewString + text.Substring(checked(num2 + 1));
                    // The search goes on after the inserted text, so a new value that itself
                    // contains "<name>" is not replaced again.
                    num2 = checked(num + sNewString.Length - 1);
                }

                num = text.IndexOf(sMarkerChar1, checked(num2 + 1));
                if (num >= 0)
                {
                    num2 = text.IndexOf(text2, checked(num + 1));
                }
            }

            return text;
        }
    }
}
