/*
 * Builds throwaway drawings for the tests: each instance opens a new document, makes it active and
 * starts a transaction that the helpers use to add blocks, attribute definitions and references.
 * Attributes reads back the live attribute references, and FieldOn writes the field code that
 * links one object's text to another's.
 */
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

// The active document is shared by every test, so they run one at a time.
[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]

namespace BrimeBex.Tests
{
    /// <summary>A new active drawing, built through the stand-in as a plug-in would build one.</summary>
    public class TestDrawing
    {
        public readonly Database Db;
        public readonly Transaction Tr;

        public TestDrawing()
        {
            // Making the new document active also makes its database the working one, so code that
            // reads the active document sees this drawing.
            Application.DocumentManager.MdiActiveDocument = Application.DocumentManager.Add("acad.dwt");
            Db = Application.DocumentManager.MdiActiveDocument.Database;
            Tr = Db.TransactionManager.StartTransaction();
        }

        public AcadDrawing Dwg => new AcadDrawing(Db, Tr);
        public BlockTable Blocks => (BlockTable)Tr.GetObject(Db.BlockTableId, OpenMode.ForRead);
        /// <summary>
        /// Model space is the default, opened for writing so that entities can be appended.
        /// </summary>
        public BlockTableRecord Space(string name = BlockTableRecord.ModelSpace) => (BlockTableRecord)Tr.GetObject(Blocks[name], OpenMode.ForWrite);

        /// <summary>
        /// Each prompt is the tag plus "?", which the spreadsheet tests expect back.
        /// </summary>
        public static AttributeDefinition Def(string tag, string text = "", bool constant = false) =>
            new AttributeDefinition { Tag = tag, TextString = text, Prompt = tag + "?", Constant = constant };

        public BlockTableRecord Block(string name, params AttributeDefinition[] definitions)
        {
            var block = new BlockTableRecord { Name = name };
            Blocks.Add(block);
            foreach (var definition in definitions)
                block.AppendEntity(definition);
            return block;
        }

        /// <summary>Inserts the block with attributes given as TAG=text.</summary>
        public BlockReference Insert(BlockTableRecord owner, BlockTableRecord block, double x, params string[] attributes)
        {
            var reference = new BlockReference(new Point3d(x, 0, 0), block.ObjectId);
            owner.AppendEntity(reference);
            foreach (var attribute in attributes)
            {
                // A bare "T=" gives an empty text, and the tag is everything before the first '='.
                var parts = attribute.Split('=');
                reference.AttributeCollection.AppendAttribute(new AttributeReference { Tag = parts[0], TextString = parts[1] });
            }
            return reference;
        }

        /// <summary>
        /// Erased ids are skipped, so attributes that a sync erases drop out of the list.
        /// </summary>
        public List<AttributeReference> Attributes(BlockReference reference) =>
            reference.AttributeCollection.Cast<ObjectId>().Where(id => !id.IsErased).Select(id => (AttributeReference)Tr.GetObject(id, OpenMode.ForRead)).ToList();

        /// <summary>The field code that reads an object's text property.</summary>
        public static string FieldOn(DBObject source) => "%<\\AcObjProp Object(%<\\_ObjId " + source.ObjectId.ToString().Trim('(', ')') + ">%).TextString>%";
    }
}
