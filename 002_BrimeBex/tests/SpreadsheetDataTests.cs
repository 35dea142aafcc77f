/*
 * Tests how the spreadsheet's data classes scan a block's references, name and prompt its tags,
 * and show, record and apply edits made in grid cells. Each test builds block B with two A
 * definitions and one N, and Scan makes a fresh BdefData over it. Log captures what the editor
 * writes, which goes to the console, so the messages can be checked.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Autodesk.AutoCAD.DatabaseServices;
using Xunit;

namespace BrimeBex.Tests
{
    public class SpreadsheetDataTests
    {
        readonly TestDrawing d = new TestDrawing();
        readonly DwgData dwgData = new DwgData();
        readonly BlockTableRecord block;
        /// <summary>
        /// It is kept apart so that its prompt can differ from the first A's.
        /// </summary>
        readonly AttributeDefinition secondA = TestDrawing.Def("A");

        public SpreadsheetDataTests()
        {
            // Both flags are static and outlive a test, so each test sets them again first.
            dgvAttributesSpreadsheet.d = true;
            dgvAttributesSpreadsheet.Canceled = false;
            secondA.Prompt = "second A?";
            block = d.Block("B", TestDrawing.Def("A"), secondA, TestDrawing.Def("N"));
        }

        BdefData Scan(params ObjectId[] selection)
        {
            var bdef = new BdefData(new AcadBlock(block, d.Dwg), dwgData);
            // An empty selection is passed as null, not as an empty array.
            bdef.InitBrefs(d.Dwg, selection.Length == 0 ? null : selection);
            return bdef;
        }

        string Log(Action action)
        {
            var output = new StringWriter();
            var console = Console.Out;
            Console.SetOut(output);
            // Console output is restored in finally, even when the action throws.
            try { action(); } finally { Console.SetOut(console); }
            return output.ToString();
        }

        [Fact]
        public void InitBrefsCollectsReferencesInLayoutOrderAndTheirTags()
        {
            var holder = d.Block("Holder");
            d.Insert(holder, block, 0, "A=nested");
            d.Insert(d.Space(BlockTableRecord.PaperSpace), block, 0, "A=paper");
            d.Insert(d.Space(), block, 0, "a=1", "A=2", "N=3", "X=4");
            d.Insert(d.Space(), block, 5);
            var bdef = Scan();
            // The model-space reference sits on tab 0, the paper-space one on tab 1 and the one
            // nested in Holder on -1; the reference at x=5 has no attributes and is expected to be
            // left out.
            Assert.Equal(new[] { 0, 1, -1 }, bdef.BrefDatas.Select(b => b.layoutTab));
            // Tags are upper-cased, so a and A are one tag seen twice and the second becomes "A
            // (2)"; X has no definition, so its prompt is null and it is missing from the synced
            // lists.
            Assert.Equal(new[] { "A", "A (2)", "N", "X" }, bdef.arTags);
            Assert.Equal(new[] { "A?", "second A?", "N?", null }, bdef.arPrompts);
            Assert.Equal(new[] { "A", "A (2)", "N" }, bdef.arTags_Synced);
            Assert.Equal(new[] { "A?", "second A?", "N?" }, bdef.arPrompts_Synced);
        }

        [Fact]
        public void InitBrefsHonoursSelectionQuickScanAndCancel()
        {
            for (int i = 0; i < 10; i++)
                d.Insert(d.Space(), block, i);
            var mine = d.Insert(d.Space(), block, 0, "A=1");
            var other = d.Insert(d.Space(), d.Block("C", TestDrawing.Def("A")), 0, "A=1");
            var text = new MText();
            d.Space().AppendEntity(text);
            // Of the three selected objects, only the reference of block B is kept.
            Assert.Same(mine, Scan(mine.ObjectId, other.ObjectId, text.ObjectId).BrefDatas.Single().AcadBlockRef.BlockReference);

            dwgData.quickScan = true;
            // The ten references without attributes come first, so the quick scan gives up before
            // it reaches the one with attributes.
            Assert.Contains("Quick Scan: 10 non-attributed block found in sequence.", Log(() => Assert.Empty(Scan().BrefDatas)));
            dwgData.quickScan = false;
            Assert.Single(Scan().BrefDatas);

            dgvAttributesSpreadsheet.Canceled = true;
            Assert.Empty(Scan().BrefDatas);
        }

        [Fact]
        public void ReInitTakesTheNewNameOfARenamedBlock()
        {
            var bdef = Scan();
            block.Name = "Renamed";
            // ReInit notices the renamed block and logs both names.
            Assert.Contains("Different block name detected: B >>> Renamed", Log(() => bdef.ReInit(d.Dwg)));
            Assert.Equal("Renamed", bdef.BlockName);
        }

        [Fact]
        public void GridEditsAreShownRecordedAndApplied()
        {
            var reference = d.Insert(d.Space(), block, 0, "A=1", "A=x", "N=");
            var attributes = d.Attributes(reference);
            attributes[1].IsMTextAttribute = true;
            AcadAttributeCommons.SetTextForAttribute(attributes[2], TestDrawing.FieldOn(attributes[0]), d.Tr);
            var entries = Scan().BrefDatas[0].attDatas;
            var style = new DataGridViewCellStyle();
            var cells = entries.Select(e => { var cell = new DataGridViewTextBoxCell(); e.LoadToCell(cell, style); return cell; }).ToList();
            // The third cell shows "1", the value its field reads from the first attribute, not
            // the field code.
            Assert.Equal(new object[] { "1", "x", "1" }, cells.Select(c => c.Value));
            Assert.Same(entries[0], cells[0].Tag);
            // Only the field cell takes the given style and gets a tooltip.
            Assert.Same(style, cells[2].Style);
            Assert.NotEmpty(cells[2].ToolTipText);
            Assert.Empty(cells[0].ToolTipText);

            entries[0].LoadFromCell(cells[0]);
            // Loading an unchanged value does not mark the entry as modified.
            Assert.False(entries[0].IsModified);
            cells[0].Value = "2";
            cells[1].Value = "A\r\nB";
            entries[0].LoadFromCell(cells[0]);
            entries[1].LoadFromCell(cells[1]);
            Assert.True(entries[0].IsModified);
            foreach (var entry in entries.Take(2))
                entry.Apply(entry, d.Dwg, new UnlockLayer());
            // The multiline attribute stores the line break as "\P", while the cell still shows
            // "\r\n", and applying clears IsModified.
            Assert.Equal(new[] { "2", "A\\PB" }, attributes.Take(2).Select(a => a.TextString));
            Assert.False(entries[0].IsModified);
            Assert.Equal(new object[] { "2", "A\r\nB" }, cells.Take(2).Select(c => c.Value));

            // An entry made from a definition with no parent reports no fields and keeps the last
            // argument as its edited MText code.
            var fromDefinition = new AttData(secondA, null, 1, "bold", "\\Lbold");
            Assert.False(fromDefinition.hasFields);
            Assert.Equal("\\Lbold", fromDefinition.editedmtextcode);
        }

        [Fact]
        public void EvaluateReadsAnotherAttributeOrFails()
        {
            var reference = d.Insert(d.Space(), block, 0, "A=source", "N=");
            var entry = Scan().BrefDatas[0].attDatas[1];
            Assert.Equal("source", entry.Evaluate(TestDrawing.FieldOn(d.Attributes(reference)[0])));
            // A code that it cannot evaluate shows as "###".
            Assert.Equal("###", entry.Evaluate("%<\\AcVar Date>%"));
        }

        [Fact]
        public void PositionAndDynamicPropertyEntriesApplyToTheReference()
        {
            var reference = d.Insert(d.Space(), block, 3, "A=1");
            reference.DynamicBlockReferencePropertyCollection.Add(new DynamicBlockReferenceProperty("Distance1", 10.0));
            reference.DynamicBlockReferencePropertyCollection.Add(new DynamicBlockReferenceProperty("Visibility", "On"));
            var bref = Scan().BrefDatas[0];
            // Tags that start with "~*" name the position or a dynamic property rather than an
            // attribute.
            var x = new AttData_Ex_Double(bref, 3, "~*Position X", false);
            var distance = new AttData_Ex_Double(bref, 10, "~*Distance1", false);
            var visibility = new AttData_Ex_String(bref, "On", "~*Visibility");
            x.SetValue("25", null);
            distance.SetValue("12.5", null);
            visibility.SetValue("Off", null);
            foreach (var entry in new AttData[] { x, distance, visibility })
                entry.Apply(entry, d.Dwg, new UnlockLayer(), bref.AcadBlockRef);
            Assert.Equal(25, reference.Position.X);
            // Both dynamic property values are replaced, number and text alike.
            Assert.Equal(new object[] { 12.5, "Off" }, reference.DynamicBlockReferencePropertyCollection.Select(p => p.Value));

            var feet = new AttData_Ex_Double(bref, 18, "~*Distance1", false);
            feet.SetValue("30", null);
            feet.Imperial = true;
            // With imperial shown, 30 inches reads as 2'-6": 30 / 12 floors to 2 feet, and 30 % 12
            // leaves 6 inches.
            Assert.Equal("2'-6\"", feet.Value);
            var newParent = Scan().BrefDatas[0];
            // The clone keeps the type and the edited value but belongs to the new parent.
            var clone = feet.CloneFor(newParent);
            Assert.IsType<AttData_Ex_Double>(clone);
            Assert.Same(newParent, clone.parent);
            Assert.Equal("2'-6\"", clone.Value);
            feet.SetValue(null, null);
            // Setting null goes back to the starting 18, shown as 1'-6".
            Assert.Equal("1'-6\"", feet.Value);
        }
    }
}
