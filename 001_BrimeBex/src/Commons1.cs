/*
 * The active document's editor and database, and the strings that the attribute helpers build
 * names from.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;

namespace BrimeBex
{
	public static class Commons1
	{
		public static Editor ThisEditor()
		{
			return Application.DocumentManager.MdiActiveDocument.Editor;
		}

		public static Database ThisDatabase()
		{
			return Application.DocumentManager.MdiActiveDocument.Database;
		}
	}

	public static class StringsAndThings
	{
		/// <summary>
		/// UpdateFieldCodeReference strips "(" and this string from an ObjectId's text "(n)" to get
		/// the bare n that field codes hold.
		/// </summary>
		public const string arrowAndRunning = ")";
	}
}
