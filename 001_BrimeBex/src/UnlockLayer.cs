/*
 * Unlocks the layers of entities that are about to be changed and locks them again afterwards.
 */
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;

namespace BrimeBex
{
	public class UnlockLayer
	{
		private readonly List<LayerTableRecord> unlockedLayers = new List<LayerTableRecord>();

		/// <summary>
		/// Unlocks the entity's layer if it is locked and remembers it. Null, or an entity that is on
		/// no layer yet, does nothing.
		/// </summary>
		public void Unlock(Entity entity, Transaction tran)
		{
			if (entity == null || entity.LayerId.IsNull)
			{
				return;
			}
			LayerTableRecord layer = (LayerTableRecord)tran.GetObject(entity.LayerId, OpenMode.ForWrite);
			if (layer.IsLocked)
			{
				layer.IsLocked = false;
				unlockedLayers.Add(layer);
			}
		}

		/// <summary>
		/// Locks again every layer that Unlock unlocked.
		/// </summary>
		public void Restore()
		{
			foreach (LayerTableRecord layer in unlockedLayers)
			{
				layer.IsLocked = true;
			}
			unlockedLayers.Clear();
		}
	}
}
