/*
 * A block definition and a block reference, each with the drawing it was read from.
 */
using Autodesk.AutoCAD.DatabaseServices;

namespace BrimeBex
{
    public class AcadBlock
    {
        public AcadBlock(BlockTableRecord block, AcadDrawing drawing)
        {
            Block = block;
            Drawing = drawing;
        }

        public BlockTableRecord Block { get; }
        public AcadDrawing Drawing { get; }

        /// <summary>
        /// The block's name; for an anonymous definition, the name of the dynamic block that its
        /// references come from.
        /// </summary>
        public string EffectiveName()
        {
            if (Block.IsAnonymous)
            {
                foreach (ObjectId id in Block.GetBlockReferenceIds(true, false))
                {
                    BlockReference bref = (BlockReference)Drawing.Transaction.GetObject(id, OpenMode.ForRead);
                    return ((BlockTableRecord)Drawing.Transaction.GetObject(bref.DynamicBlockTableRecord, OpenMode.ForRead)).Name;
                }
            }
            return Block.Name;
        }
    }

    public class AcadBlockReference
    {
        public AcadBlockReference(BlockReference blockReference, AcadDrawing drawing)
        {
            BlockReference = blockReference;
            Drawing = drawing;
        }

        public BlockReference BlockReference { get; }
        public AcadDrawing Drawing { get; }

        /// <summary>
        /// Sets the reference's dynamic property of that name to the value.
        /// </summary>
        public void SetDynProp(string name, object value)
        {
            foreach (DynamicBlockReferenceProperty property in BlockReference.DynamicBlockReferencePropertyCollection)
            {
                if (property.PropertyName == name) property.Value = value;
            }
        }
    }
}
