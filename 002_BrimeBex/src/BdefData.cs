/*
 * Collects, per block definition, the block references to show in the grid and the distinct
 * attribute tags and prompts they carry. InitBrefs walks either all references of the definition
 * or a given selection and builds a BrefData for each. AddBref keeps those with attributes, and
 * the list is then ordered by layout with LayoutComparer. Tags are kept in two sets, one from each
 * BrefData's attDatas and one from its attDatasSynced, each tag added once with the prompt of its
 * first occurrence. ReInit refreshes the stored names from the drawing by handle.
 */
using System.Collections.Generic;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices; // Database etc
using Autodesk.AutoCAD.Geometry; // Point etc
using Autodesk.AutoCAD.Runtime;
using Toolbox;

namespace BrimeBex
{
    public class BdefData : System.Collections.IEnumerable 
    {
        /// <summary>
        /// "DWG file" OR (non dwgsheet) "Filter Window"
        /// </summary>
        public DwgData parent;

        public bool matched = false;

        /// <summary>
        /// Handle of the block table record; ReInit finds the definition by it, so a renamed block
        /// is still found.
        /// </summary>
        public Handle handle;
        /// <summary>
        /// BlockName may different (this maintain the initial)
        /// </summary>
        public string BlockName;
        public string EffectiveName;

        /// <summary>
        /// Only references with at least one attribute entry, in layout order after InitBrefs.
        /// </summary>
        public List<BrefData> BrefDatas;

        /// <summary>
        /// arTags and arPrompts run in parallel: the prompt at an index belongs to the tag at the
        /// same index; the synced lists pair up the same way.
        /// </summary>
        public List<string> arTags;
        public List<string> arPrompts;

        public void ReInit(AcadDrawing mDwg)
        {
            var bd = Commons2.Handent(handle.ToString(), mDwg) as BlockTableRecord;
            // A handle that no longer resolves to a block definition leaves the names as they
            // were.
            if(bd==null) return;

            // A rename is reported before the stored name is replaced.
            if (BlockName != bd.Name)
            {
                parent.Log("Different block name detected: " + BlockName + " >>> " + bd.Name);
            }

            var mab = new AcadBlock(bd,mDwg);
            BlockName = mab.Block.Name;
            EffectiveName = mab.EffectiveName();

        }

        public BdefData (AcadBlock bdef, DwgData dwgD)
        {
            if (!dgvAttributesSpreadsheet.d) return;

            BlockName = bdef.Block.Name;
            EffectiveName = bdef.EffectiveName();
            parent = dwgD;
            handle = bdef.Block.Handle;
        }


        public List<string> arTags_Synced;
        public List<string> arPrompts_Synced;
        public void InitBrefs(AcadDrawing mDwg, ObjectId[] ss_ObjIds=null)
        {
            // All lists are recreated, so calling this again rebuilds the data from scratch.
            arTags = new List<string>();
            arTags_Synced = new List<string>();
            arPrompts = new List<string>();
            arPrompts_Synced = new List<string>();
            BrefDatas = new List<BrefData>();

            Transaction tr = mDwg.Transaction;

            DocumentLock dl = null ;
            // The document is locked only when the drawing has an open document, and the lock is
            // released after sorting, or when the scan fails.
            if (mDwg.Document != null) dl = mDwg.Document.LockDocument();



            try
            {
                BlockTable blockTable = mDwg.Blocks(OpenMode.ForWrite);

                // The definition is looked up by BlockName, not by handle.
                BlockTableRecord mBlock = (BlockTableRecord)tr.GetObject(blockTable[BlockName], OpenMode.ForRead);
                mBlock.UpgradeOpen();

                ObjectIdCollection brefIds;
               // Without a selection all references of the definition are taken; with one, the
               // selected ids are used and filtered below.
               if (ss_ObjIds == null)
                   brefIds = mBlock.GetBlockReferenceIds(true, true);
               else
                   brefIds = new ObjectIdCollection(ss_ObjIds);

               bool firstNonnattref = false;
               int cnt_nonAttRef = 0;
               foreach (ObjectId id in brefIds)
               {
                   // Selected objects that are not inserts are skipped, and the loop stops once
                   // Canceled is set.
                   if (ss_ObjIds != null && id.ObjectClass.DxfName != "INSERT")
                       continue;
                   if (dgvAttributesSpreadsheet.Canceled) break;
                   BlockReference refBlk = (BlockReference)tr.GetObject(id, OpenMode.ForRead);

                    AcadBlockReference mAcadBlockRef =  new AcadBlockReference( refBlk, mDwg);
                    BrefData mBrefData=null;
                    if (ss_ObjIds != null)
                    {
                        // From a selection only inserts of this definition are kept.
                        if (refBlk.BlockTableRecord == mBlock.Id)
                            mBrefData = new BrefData(this, mAcadBlockRef, firstNonnattref);
                    }
                    else
                        mBrefData = new BrefData(this, mAcadBlockRef, firstNonnattref);


                    if (mBrefData != null)
                    {
                        // firstNonnattref turns true at the first reference without synced attributes
                        // and then stays true.
                        if (mBrefData.attDatasSynced.Count == 0 && firstNonnattref == false)
                            firstNonnattref = true;// this is a non sync counter/index

                        if (parent.quickScan)
                        {
                            // Once firstNonnattref is set, ten references in a row without attributes
                            // end the scan with a message. A reference with attributes sets the
                            // counter to -1, which stops counting for the rest of the loop; e.g. nine
                            // empty inserts and then one with attributes means no cut-off at all.
                            if (mBrefData.attDatas.Count == 0 && cnt_nonAttRef >= 0 && firstNonnattref)
                            {
                                cnt_nonAttRef++;
                                if (cnt_nonAttRef >= 10)
                                {
                                    parent.Log("Block: " + BlockName);
                                    parent.Log(brefIds.Count.ToString() + " inserted blocks found.");
                                    parent.Log("Quick Scan: 10 non-attributed block found in sequence. The rest of the blocks are omitted.");
                                    break;
                                }
                            }
                            else
                            {
                                cnt_nonAttRef = -1;
                            }
                        }
                        // AddBref still drops references with no attribute entries.
                        AddBref(mBrefData);
                    }
                }
               // Sorted once after the loop; references with no layout (-1) go last.
               BrefDatas.Sort(new Sorting.LayoutComparer());
            }
            finally
            {
                if (dl != null) dl.Dispose();
            }
       }

        internal void AddBref(BrefData b)
        {
            // A reference is kept only if it has plain or synced attribute entries, and its tags
            // are then merged in.
            if (b.attDatas.Count>0 || b.attDatasSynced.Count>0)
            {
                BrefDatas.Add(b);
                AddTags(b);
            }
        }

        void AddTags(BrefData b)
        {
            // Tags are compared by TagFull, so case differences merge while duplicates within one
            // block stay apart as "TAG (2)" and so on.
            List<AttData> myList =b.attDatas;
            if (myList != null)
            {
                foreach (AttData att in myList)
                {
                    if (!arTags.Contains(att.TagFull()))
                    {
                        arTags.Add(att.TagFull());
                        arPrompts.Add(att.prompt);
                    }
                }
            }

            myList =b.attDatasSynced;
            if (myList != null)
            {
                foreach (AttData att in myList)
                {
                    if (!arTags_Synced.Contains(att.TagFull()))
                    {
                        arTags_Synced.Add(att.TagFull());
                        arPrompts_Synced.Add(att.prompt);
                    }
                }
            }
        }

        /// <summary>
        /// List iterator for use in <code>foreach</code>
        /// </summary>
        /// <returns>an enumerator over the BrefDatas list</returns>
        public System.Collections.IEnumerator GetEnumerator()
        {
            // BrefDatas is only created in InitBrefs, so enumerate after it has run.
            return BrefDatas.GetEnumerator();
        }
    
    }

}

namespace Sorting
{
    internal class LayoutComparer : System.Collections.Generic.Comparer<BrimeBex.BrefData>
    {
        public override int Compare(BrimeBex.BrefData x, BrimeBex.BrefData y)
        {
            // Orders by layoutTab ascending with -1 after all others; e.g. tabs 2, -1, 0 sort as
            // 0, 2, -1.
            if (x.layoutTab == y.layoutTab) return 0;
            else if (x.layoutTab == -1) return 1; // (no layout) is last one
                else if (y.layoutTab == -1) return -1; // (no layout) is last one
            else if(x.layoutTab<y.layoutTab) return -1;
                return 1;
        }
    }
}
