/*
 * Turns database field values into trimmed display strings, cleans phone and numeric text, and
 * reads template subjects and bodies from the correspondenceadmin table. FN and FN2 trim a field,
 * turn DBNull and a few exact date or time placeholder strings into empty text, then strip tabs,
 * and FN also strips CRLF pairs. FBN reduces free text to a numeric string or "0". The two
 * template lookups pass their key through FBN, read the first matching row on the caller's open
 * connection with FN or FN2, and close the reader before returning.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Data;
using System.Data.SqlClient;
using System.Runtime.CompilerServices;

namespace CRAlerts
{
    
    
    [global::Microsoft.VisualBasic.CompilerServices.StandardModule()]
    sealed class mdlCommon
    {
        // Used for Text fields
        internal static string FN(IDataRecord WhichRecord, string WhichField)
        {
            string Result = "";
            // Asking by ordinal means a field name missing from the record throws instead of
            // yielding empty text.
            if (WhichRecord.IsDBNull(WhichRecord.GetOrdinal(WhichField)))
            {
                Result = "";
            }
            else
            {
                Result = Strings.Trim(Conversions.ToString(WhichRecord[WhichField]));
            }

            // Only whole-string, case-sensitive matches are blanked, so "1/1/1900" becomes ""
            // while "1/1/1900 12:00:00 AM" is kept unchanged.
            if (Operators.CompareString(Result, "1/1/1900", false) == 0 | Operators.CompareString(Result, "01/01/1900", false) == 0)
            {
                Result = "";
            }

            if (Operators.CompareString(Result, "12/30/1899", false) == 0)
            {
                Result = "";
            }

            // A bare midnight time string is treated as no value, the same as the placeholder
            // dates above.
            if (Operators.CompareString(Result, "12:00:00 AM", false) == 0)
            {
                Result = "";
            }

            // Remove CRLF and tabs
            Result = Strings.Replace(Strings.Replace(Result, "\r\n", "", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary), "\t", "", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary);
            // The coalesce means callers always receive a string, never null.
            return Result ?? "";
        }

        // Used for Text fields in a DataRow
        internal static string FN(DataRow WhichRecord, string WhichField)
        {
            string Result = "";
            // This overload reads through the DataRow indexer but applies exactly the same
            // blanking and stripping rules as the IDataRecord version.
            if (Information.IsDBNull(RuntimeHelpers.GetObjectValue(WhichRecord[WhichField])))
            {
                Result = "";
            }
            else
            {
                Result = Strings.Trim(Conversions.ToString(WhichRecord[WhichField]));
            }

            if (Operators.CompareString(Result, "1/1/1900", false) == 0 | Operators.CompareString(Result, "01/01/1900", false) == 0)
            {
                Result = "";
            }

            if (Operators.CompareString(Result, "12/30/1899", false) == 0)
            {
                Result = "";
            }

            if (Operators.CompareString(Result, "12:00:00 AM", false) == 0)
            {
                Result = "";
            }

            // Remove CRLF and tabs
            Result = Strings.Replace(Strings.Replace(Result, "\r\n", "", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary), "\t", "", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary);

            return Result ?? "";
        }

        // Used for MEMO fields
        internal static string FN2(IDataRecord WhichRecord, string WhichField)
        {
            // Unlike FN, only tabs are removed below, so multi-line memo text keeps its CRLF line
            // breaks.
            string Result = "";
            if (WhichRecord.IsDBNull(WhichRecord.GetOrdinal(WhichField)))
            {
                Result = "";
            }
            else
            {
                Result = Strings.Trim(Conversions.ToString(WhichRecord[WhichField]));
            }

            if (Operators.CompareString(Result, "1/1/1900", false) == 0 | Operators.CompareString(Result, "01/01/1900", false) == 0)
            {
                Result = "";
            }

            if (Operators.CompareString(Result, "12/30/1899", false) == 0)
            {
                Result = "";
            }

            if (Operators.CompareString(Result, "12:00:00 AM", false) == 0)
            {
                Result = "";
            }

            // Remove tabs
            Result = Strings.Replace(Result, "\t", "", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary);
            return Result ?? "";
        }
        // Make sure all phone numbers are (999) 999-9999
        internal static string FixPhone(string Phone)
        {
            // Lengths are measured after trimming: "5551234567" becomes "(555) 123-4567" and
            // "5551234" becomes "555-1234". Any other non-blank length is returned as given, and
            // blank input gives "".
            string Result = "";

            if (Strings.Len(Strings.Trim(Phone)) > 0)
            {
                if (Strings.Len(Strings.Trim(Phone)) == 10)
                {
                    Result = "(" + Strings.Left(Phone, 3) + ") " + Strings.Mid(Phone, 4, 3) + "-" + Strings.Right(Phone, 4);
                }
                else if (Strings.Len(Strings.Trim(Phone)) == 7)
                {
                    Result = Strings.Left(Phone, 3) + "-" + Strings.Right(Phone, 4);
                }
                else
                {
                    Result = Phone;
                }
            }
            else
            {
                Result = "";
            }

            return Result;
        }

        /// <summary>
        /// Strips commas and dollar signs and then checks the text with IsNumeric. For example "
        /// $1,234.50 " yields "1234.50", while "abc" or blank input yields "0". The result is a
        /// string, not a number.
        /// </summary>
        internal static string FBN(string WhichValue)
        {
            string Result = "";
            if (Strings.Len(Strings.Trim(WhichValue)) == 0)
            {
                Result = "0";
            }
            else
            {
                string WRKValue = Strings.Replace(Strings.Replace(Strings.Trim(WhichValue), ",", "", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary), "$", "", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary);

                if (Versioned.IsNumeric(WRKValue))
                {
                    Result = WRKValue;
                }
                else
                {
                    Result = "0";
                }
            }

            return Result;
        }

        #region Correspondence Administration

        internal static string FindTemplateSubject(string Seq, ref SqlConnection con)
        {
            // Look in the database to find the appropriate text
            string Result = "";

            SqlCommand cmd = new SqlCommand("select csubject from correspondenceadmin where seq=@seq", con);
            // The key is cleaned by FBN, so a blank or non-numeric Seq is sent as "0" instead of
            // failing. AddWithValue types the parameter from the string it is given.
            cmd.Parameters.AddWithValue("@seq", mdlCommon.FBN(Seq));
            SqlDataReader rdr = cmd.ExecuteReader();
            // Only the first row is read, and when no row matches the method returns "".
            if (rdr.HasRows)
            {
                rdr.Read();
                // FN already trims, so a subject made only of whitespace comes back as "".
                if (Strings.Len(Strings.Trim(mdlCommon.FN(rdr, "csubject"))) > 0)
                {
                    Result = mdlCommon.FN(rdr, "csubject");
                }
                else
                {
                    Result = "";
                }
            }
            // The reader must be closed because, without multiple active result sets, a
            // SqlConnection can hold only one open reader, and the caller's next command on the
            // same connection would fail.
            rdr.Close();
            return Result;
        }

        internal static string FindTemplateText(string Seq, ref SqlConnection con)
        {
            // Look in the database to find the appropriate text
            string Result = "";

            SqlCommand cmd = new SqlCommand("select cText from correspondenceadmin where seq=@seq", con);
            cmd.Parameters.AddWithValue("@seq", mdlCommon.FBN(Seq));
            SqlDataReader rdr = cmd.ExecuteReader();
            if (rdr.HasRows)
            {
                rdr.Read();
                // FN2 is used here so a template body keeps its line breaks, while the subject
                // lookup above flattens them with FN.
                if (Strings.Len(Strings.Trim(mdlCommon.FN2(rdr, "cText"))) > 0)
                {
                    Result = mdlCommon.FN2(rdr, "cText");
                }
                else
                {
                    Result = "";
                }
            }
            // Closing the reader frees the shared connection for the caller's next command, the
            // same as in the subject lookup.
            rdr.Close();
            return Result;
        }

        #endregion
    }
}
