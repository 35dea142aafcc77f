/*
 * A drawing's part of the spreadsheet: its log, which goes to the editor, and the quick-scan switch.
 */
using System;

namespace BrimeBex
{
    public class DwgData
    {
        /// <summary>
        /// Switches on InitBrefs' quick scan, which stops after ten references in a row without
        /// attributes.
        /// </summary>
        public bool quickScan;

        /// <summary>
        /// Adds a line to the log.
        /// </summary>
        public void Log(string message)
        {
            pLogging(message, false);
        }

        /// <summary>
        /// Writes a log line to the editor, marked when it reports an error.
        /// </summary>
        public static void pLogging(string message, bool isError)
        {
            Commons1.ThisEditor().WriteMessage(Environment.NewLine + (isError ? "Error: " : "") + message);
        }
    }
}
