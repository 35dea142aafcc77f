/*
 * The attribute spreadsheet's settings that the data classes read, and the way it shows numbers.
 */
using System;
using System.Globalization;

namespace BrimeBex
{
    public class dgvAttributesSpreadsheet
    {
        /// <summary>
        /// BdefData's constructor reads no block while this is off; the spreadsheet turns it on
        /// before it collects data.
        /// </summary>
        public static bool d;

        /// <summary>
        /// Ends InitBrefs' loop over the references.
        /// </summary>
        public static bool Canceled;

        /// <summary>
        /// A number as the grid shows it: in feet and inches when imperial is true, e.g. 18 as
        /// 1'-6", else as a plain decimal. Toolbox.Commons4.ValX reads both back.
        /// </summary>
        public static string ValueToString(double value, bool? imperial)
        {
            if (imperial != true)
            {
                return value.ToString(CultureInfo.InvariantCulture);
            }
            double inches = Math.Abs(value);
            return (value < 0 ? "-" : "") + Math.Floor(inches / 12) + "'-" + (inches % 12).ToString(CultureInfo.InvariantCulture) + "\"";
        }
    }
}
