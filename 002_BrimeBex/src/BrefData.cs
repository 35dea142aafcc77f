/*
 * One block reference as the grid shows it: its layer, the tab order of the layout that holds it,
 * and an AttData for each of its attribute references.
 */
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;

namespace BrimeBex
{
    public class BrefData
    {
        public BdefData parent;
        public AcadBlockReference AcadBlockRef;
        public bool firstNonAttRef;

        public string layer;
        /// <summary>
        /// Tab order of the layout whose space holds the reference; -1 when no layout holds it, as
        /// for a reference inside another block's definition.
        /// </summary>
        public int layoutTab;

        /// <summary>
        /// One entry per attribute reference; attDatasSynced holds those of them that have a
        /// definition to pair with.
        /// </summary>
        public List<AttData> attDatas = new List<AttData>();
        public List<AttData> attDatasSynced = new List<AttData>();

        public BrefData(BdefData bdefD, AcadBlockReference abref, bool firstNonAttRef)
        {
            parent = bdefD;
            AcadBlockRef = abref;
            this.firstNonAttRef = firstNonAttRef;

            BlockReference bref = abref.BlockReference;
            AcadDrawing mDwg = abref.Drawing;
            Transaction tr = mDwg.Transaction;
            layer = bref.Layer;
            BlockTableRecord owner = (BlockTableRecord)tr.GetObject(bref.OwnerId, OpenMode.ForRead);
            layoutTab = owner.IsLayout ? ((Layout)tr.GetObject(owner.LayoutId, OpenMode.ForRead)).TabOrder : -1;

            // Repeated tags are numbered by occurrence, which gives them their " (n)" suffix.
            List<string> tags = new List<string>();
            foreach (ObjectId id in bref.AttributeCollection)
            {
                if (id.IsErased) continue;
                AttributeReference attref = (AttributeReference)tr.GetObject(id, OpenMode.ForRead);
                string tag = attref.Tag.ToUpper();
                tags.Add(tag);
                AttributeDefinition adef = AcadAttributeCommons.FindAttributeDef(attref, bref, mDwg);
                AttData att = new AttData(attref, this, tags.Count(t => t == tag), adef?.Prompt, mDwg);
                attDatas.Add(att);
                if (adef != null) attDatasSynced.Add(att);
            }
        }

        /// <summary>
        /// The property name in a dynamic-property entry's tag, which begins with the "~*" of the
        /// position entries' tags.
        /// </summary>
        public static string TagFromDynamicProp(string tag)
        {
            return tag.StartsWith("~*") ? tag.Substring(2) : tag;
        }
    }
}
