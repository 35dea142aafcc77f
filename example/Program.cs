/*
 * Plays the host's part for the plug-in, then uses the attribute library on the open drawing as
 * the attribute spreadsheet would.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using BrimeBex;

static class Program
{
    static void Main()
    {
        // Open a drawing, then load the plug-in from its file and start it, as the host does.
        Application.DocumentManager.MdiActiveDocument = Application.DocumentManager.Add("acad.dwt");
        // The plug-in is loaded from BrimeBex.dll beside this program, and every type in it that
        // implements IExtensionApplication is created through its parameterless constructor.
        var plugIn = Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BrimeBex.dll"));
        var applications = plugIn.GetTypes().Where(t => typeof(IExtensionApplication).IsAssignableFrom(t))
            .Select(t => (IExtensionApplication)Activator.CreateInstance(t)).ToList();
        foreach (var application in applications)
        {
            // Each application is initialized before the drawing is touched and terminated after
            // the transaction ends.
            application.Initialize();
            Console.WriteLine("Initialize: " + application.GetType().Name);
        }

        var db = Application.DocumentManager.MdiActiveDocument.Database;
        using (var tr = db.TransactionManager.StartTransaction())
        {
            var dwg = new AcadDrawing(db, tr);
            var blocks = dwg.Blocks(OpenMode.ForWrite);
            var block = new BlockTableRecord { Name = "DOOR" };
            blocks.Add(block);
            foreach (var tag in new[] { "NUMBER", "WIDTH", "FIRE_RATING" })
                block.AppendEntity(new AttributeDefinition { Tag = tag, Prompt = tag.ToLower() + "?", TextString = "-" });
            var space = (BlockTableRecord)tr.GetObject(blocks[BlockTableRecord.ModelSpace], OpenMode.ForWrite);
            var inSync = Insert(space, block, 0, "NUMBER=D01", "WIDTH=900", "FIRE_RATING=EI30");
            // D02 lacks WIDTH and FIRE_RATING and carries HEIGHT, which the block does not define,
            // so it starts out of step with the block.
            var outOfSync = Insert(space, block, 2000, "NUMBER=D02", "HEIGHT=2100");

            // This is set before the BdefData below is built.
            dgvAttributesSpreadsheet.d = true;
            var bdef = new BdefData(new AcadBlock(block, dwg), new DwgData());
            Print("Before", bdef, dwg);

            // D02 is synced with the block between the two prints, so only the second print shows
            // the result.
            AcadAttributeCommons.AttributesSYNC(block, outOfSync, tr);
            // The WIDTH entry comes from the data of the first scanned reference, which the first
            // Print filled.
            var width = bdef.BrefDatas[0].attDatas.First(a => a.tag == "WIDTH");
            width.SetValue("1000", null);
            // Apply writes the edited value back to the attribute in the open transaction.
            width.Apply(width, dwg, new UnlockLayer());
            Print("After syncing D02 and setting D01's WIDTH to 1000", bdef, dwg);
            // The transaction is committed only after the second Print has read everything back.
            tr.Commit();
        }

        foreach (var application in applications)
        {
            application.Terminate();
            Console.WriteLine("Terminate: " + application.GetType().Name);
        }
    }

    static BlockReference Insert(BlockTableRecord space, BlockTableRecord block, double x, params string[] attributes)
    {
        var reference = new BlockReference(new Point3d(x, 0, 0), block.ObjectId);
        space.AppendEntity(reference);
        foreach (var parts in attributes.Select(a => a.Split('=')))
            reference.AttributeCollection.AppendAttribute(new AttributeReference { Tag = parts[0], TextString = parts[1] });
        return reference;
    }

    static void Print(string title, BdefData bdef, AcadDrawing dwg)
    {
        // Each Print rescans, so the second listing reflects the sync and the WIDTH change.
        bdef.InitBrefs(dwg);
        Console.WriteLine(title + ":");
        foreach (BrefData bref in bdef)
            Console.WriteLine("  " + bdef.BlockName + " at x=" + bref.AcadBlockRef.BlockReference.Position.X + ": "
                + string.Join(", ", bref.attDatas.Select(a => a.TagFull() + "=" + a.Value + (bref.attDatasSynced.Contains(a) ? "" : " (no definition)"))));
    }
}
