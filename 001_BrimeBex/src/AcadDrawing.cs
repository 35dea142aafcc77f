/*
 * A drawing as the attribute helpers see it: a database together with the transaction that is
 * open on it.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;

namespace BrimeBex
{
	public class AcadDrawing
	{
		public AcadDrawing(Database database, Transaction transaction)
		{
			Database = database;
			Transaction = transaction;
		}

		public Database Database { get; }
		public Transaction Transaction { get; }

		/// <summary>
		/// The open document of this drawing's database, or null when no document holds it.
		/// </summary>
		public Document Document
		{
			get
			{
				foreach (Document document in Application.DocumentManager)
				{
					if (document.Database == Database)
					{
						return document;
					}
				}
				return null;
			}
		}

		public BlockTable Blocks(OpenMode mode)
		{
			return (BlockTable)Transaction.GetObject(Database.BlockTableId, mode);
		}
	}
}
