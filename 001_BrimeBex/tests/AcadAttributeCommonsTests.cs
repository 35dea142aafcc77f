/*
 * Checks the attribute helpers on drawings built by TestDrawing: finding fields and formatting in
 * text, pairing attribute references with definitions, rebuilding a reference's attributes from
 * its block, repointing field links, reading an MLeader's block attributes and storing text or
 * fields. The field initializer gives each test a fresh drawing, so nothing carries over from one
 * test to the next.
 */
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Xunit;

namespace BrimeBex.Tests
{
    public class AcadAttributeCommonsTests
    {
        readonly TestDrawing d = new TestDrawing();

        [Fact]
        public void TextTestsFindFieldsAndFormatsAndNormalizeBackslashes()
        {
            Assert.True(AcadAttributeCommons.TextStringHasFields("Area %<x>% m2"));
            // An opening "%<" without a closing "%>" is no field, and null gives false instead of
            // throwing.
            Assert.False(AcadAttributeCommons.TextStringHasFields("%< open"));
            Assert.False(AcadAttributeCommons.TextStringHasFields(null));
            Assert.True(AcadAttributeCommons.TextStringHasFormat("a\\Lb"));
            // Only some backslash codes count as format: "\L" does, but the paragraph break "\P"
            // does not.
            Assert.False(AcadAttributeCommons.TextStringHasFormat("a\\Pb"));
            // As raw text, a\Lb\Pc becomes a\\Lb\Pc: the backslash before L is doubled, the one
            // before P is kept, and a lone trailing backslash is doubled too.
            Assert.Equal("a\\\\Lb\\Pc", AcadAttributeCommons.NormalizeText("a\\Lb\\Pc"));
            Assert.Equal("a\\\\", AcadAttributeCommons.NormalizeText("a\\"));
            Assert.Equal("", AcadAttributeCommons.NormalizeText(""));
        }

        [Fact]
        public void FindAttributeDefPairsByTagAndOccurrence()
        {
            var second = TestDrawing.Def("X");
            var block = d.Block("B", TestDrawing.Def("X"), TestDrawing.Def("X", constant: true), TestDrawing.Def("Y"), second);
            var reference = d.Insert(d.Space(), block, 0, "x=1", "Y=2", "X=3", "Z=4");
            var attributes = d.Attributes(reference);
            // The definitions run X, constant X, Y, X and the reference carries x, Y, X, Z. Tags
            // compare without case, so attributes[2] is the second X; with the constant definition
            // skipped, it pairs with the last definition, second, while Z pairs with none.
            Assert.Same(second, AcadAttributeCommons.FindAttributeDef(attributes[2], reference, d.Dwg));
            Assert.Null(AcadAttributeCommons.FindAttributeDef(attributes[3], reference, d.Dwg));
        }

        [Fact]
        public void SyncRebuildsAttributesInDefinitionOrder()
        {
            var block = d.Block("B", TestDrawing.Def("A", "defA"), TestDrawing.Def("B", "defB"), TestDrawing.Def("C", "defC"));
            var reference = d.Insert(d.Space(), block, 0, "A=a1", "Z=orphan", "B=own B");
            var orphan = d.Attributes(reference)[1];
            AcadAttributeCommons.AttributesSYNC(block, reference, d.Tr);
            var synced = d.Attributes(reference);
            // The attributes end in definition order, A, B, C: texts already on the reference
            // survive, the missing C takes its default text, and the orphan Z is erased rather
            // than kept.
            Assert.Equal(new[] { "A", "B", "C" }, synced.Select(a => a.Tag));
            Assert.Equal(new[] { "a1", "own B", "defC" }, synced.Select(a => a.TextString));
            Assert.True(orphan.IsErased);
        }

        [Fact]
        public void SyncCanKeepFoundAttributesOrTheirStyle()
        {
            var block = d.Block("B", TestDrawing.Def("A", "defA"), TestDrawing.Def("C", "defC"));
            var kept = d.Insert(d.Space(), block, 0, "A=a1");
            var keptA = d.Attributes(kept)[0];
            // keepExistingFound leaves A as the same object, so its ObjectId stays first and only
            // C is new.
            AcadAttributeCommons.AttributesSYNC(block, kept, d.Tr, keepExistingFound: true);
            Assert.Equal(new[] { keptA.ObjectId, d.Attributes(kept)[1].ObjectId }, kept.AttributeCollection.Cast<ObjectId>());

            var styled = d.Insert(d.Space(), block, 10, "A=a1");
            d.Attributes(styled)[0].Height = 7;
            // preserveDestinationStyle keeps A's own height of 7, while the newly made C reads 0.
            AcadAttributeCommons.AttributesSYNC(block, styled, d.Tr, preserveDestinationStyle: true);
            Assert.Equal(new[] { 7.0, 0.0 }, d.Attributes(styled).Select(a => a.Height));
        }

        [Fact]
        public void SyncOfALockedNonAnnotativeReferenceRelocksAndKeepsOnlyTheCurrentScale()
        {
            var layers = (LayerTable)d.Tr.GetObject(d.Db.LayerTableId, OpenMode.ForWrite);
            var layer = new LayerTableRecord { Name = "Locked", IsLocked = true };
            layers.Add(layer);
            var block = d.Block("B", TestDrawing.Def("A", "defA"));
            var reference = d.Insert(d.Space(), block, 0);
            reference.Layer = "Locked";
            var scales = d.Db.ObjectContextManager.GetContextCollection(StringsAndThings.arrowAndRunning + "TEXT");
            var half = new AnnotationScale { Name = "1:2" };
            scales.AddContext(half);
            reference.AddContext(scales.CurrentContext);
            reference.AddContext(half);
            // The layer has to be unlocked for the change and locked again afterwards, and only
            // the current scale is expected to remain on the reference.
            AcadAttributeCommons.AttributesSYNC(block, reference, d.Tr);
            Assert.Single(d.Attributes(reference));
            Assert.True(layer.IsLocked);
            Assert.True(reference.HasContext(scales.CurrentContext));
            Assert.False(reference.HasContext(half));
        }

        [Fact]
        public void SyncPointsFieldLinksAtTheNewAttribute()
        {
            var block = d.Block("B", TestDrawing.Def("A"));
            var reference = d.Insert(d.Space(), block, 0, "A=old");
            // link holds the field code only as plain MText contents, while text, fielded and
            // another reference's attribute get real fields below; all of them point at the
            // attribute that the sync replaces.
            var link = new MText { Contents = "see " + TestDrawing.FieldOn(d.Attributes(reference)[0]) };
            var text = new DBText();
            var fielded = new MText();
            var other = d.Attributes(d.Insert(d.Space(), block, 5, "A="))[0];
            d.Space().AppendEntity(link);
            d.Space().AppendEntity(text);
            d.Space().AppendEntity(fielded);
            foreach (var entity in new Entity[] { text, fielded, other })
            {
                var field = new Field(TestDrawing.FieldOn(d.Attributes(reference)[0]));
                entity.SetField(field);
                field.Evaluate();
            }
            // Field-bearing entities are gathered before the sync, which is then expected to
            // repoint each one at the rebuilt attribute.
            AcadAttributeCommons.GetAllEntitiesWithFieldCodes(d.Db);
            AcadAttributeCommons.AttributesSYNC(block, reference, d.Tr);
            var newId = TestDrawing.FieldOn(d.Attributes(reference)[0]);
            Assert.Equal("see " + newId, link.Contents);
            Assert.StartsWith(newId, text.getTextWithFieldCodes());
            Assert.Equal(new[] { newId, newId }, new[] { fielded.getMTextWithFieldCodes(), other.getTextWithFieldCodes() });
        }

        [Fact]
        public void GetMLeaderAttributesReadsTheBlockAttributes()
        {
            var a = TestDrawing.Def("A");
            var b = TestDrawing.Def("B");
            var block = d.Block("Tag", a, TestDrawing.Def("K", constant: true), b);
            var leader = new MLeader { BlockContentId = block.ObjectId };
            leader.SetBlockAttribute(a.ObjectId, new AttributeReference { TextString = "x" });
            leader.SetBlockAttribute(b.ObjectId, new AttributeReference { TextString = "y" });
            var texts = new List<string>();
            var blockId = ObjectId.Null;
            // The constant K is skipped: A and B come back in block order, with their texts added
            // to the list and the block's id written through ref.
            Assert.Equal(new[] { a.ObjectId, b.ObjectId }, AcadAttributeCommons.GetMLeaderAttributes(leader, d.Tr, ref blockId, texts));
            Assert.Equal(new[] { "x", "y" }, texts);
            Assert.Equal(block.ObjectId, blockId);
            Assert.Null(AcadAttributeCommons.GetMLeaderAttributes(new MLeader(), d.Tr, ref blockId));
        }

        [Fact]
        public void SetTextForAttributeStoresTextAndFields()
        {
            var reference = d.Insert(d.Space(), d.Block("B"), 0, "S=source", "T=");
            var target = d.Attributes(reference)[1];
            AcadAttributeCommons.SetTextForAttribute(target, "plain", d.Tr);
            Assert.Equal("plain", target.TextString);
            // A field code that names another object's text becomes a field, so TextString reads
            // "source".
            AcadAttributeCommons.SetTextForAttribute(target, TestDrawing.FieldOn(d.Attributes(reference)[0]), d.Tr);
            Assert.True(target.HasFields);
            Assert.Equal("source", target.TextString);
            // A date variable code stays literal text, and no field is made.
            AcadAttributeCommons.SetTextForAttribute(target, "%<\\AcVar Date>%", d.Tr);
            Assert.False(target.HasFields);
            Assert.Equal("%<\\AcVar Date>%", target.TextString);
        }
    }
}
