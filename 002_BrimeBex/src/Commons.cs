/*
 * Finding a drawing object by its handle, and reading back the numbers that the grid shows.
 */
using System;
using System.Globalization;
using Autodesk.AutoCAD.DatabaseServices;

namespace BrimeBex
{
    public static class Commons2
    {
        /// <summary>
        /// The object with that hexadecimal handle in the drawing, or null.
        /// </summary>
        public static DBObject Handent(string handle, AcadDrawing mDwg)
        {
            ObjectId id;
            if (!mDwg.Database.TryGetObjectId(new Handle(Convert.ToInt64(handle, 16)), out id)) return null;
            return mDwg.Transaction.GetObject(id, OpenMode.ForRead);
        }
    }
}

namespace Toolbox
{
    public static class Commons4
    {
        /// <summary>
        /// Reads a number as dgvAttributesSpreadsheet.ValueToString writes it, plain or as feet and
        /// inches; throws a FormatException on text that is no number.
        /// </summary>
        public static double ValX(string text, ref bool flag)
        {
            string[] feetAndInches = text.Trim().Split('\'');
            if (feetAndInches.Length == 1)
            {
                return double.Parse(feetAndInches[0], CultureInfo.InvariantCulture);
            }
            double feet = Math.Abs(double.Parse(feetAndInches[0], CultureInfo.InvariantCulture));
            double inches = double.Parse(feetAndInches[1].TrimStart('-').TrimEnd('"'), CultureInfo.InvariantCulture);
            return (feetAndInches[0].StartsWith("-") ? -1 : 1) * (feet * 12 + inches);
        }
    }
}
