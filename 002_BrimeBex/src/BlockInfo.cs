/*
 * Plain holder pairing a block's object id with a map from string to string; the map starts empty
 * and both members can be replaced.
 */
using Autodesk.AutoCAD.DatabaseServices;
using System.Collections.Generic;

namespace BrimeBex
{
    public class BlockInfo
    {
        private ObjectId mBlockId;
        public ObjectId BlockId
        {
            get { return mBlockId; }
            set { mBlockId = value; }
        }

        private Dictionary<string, string> mAttributes=new Dictionary<string,string>();
        public Dictionary<string, string> Attributes
        {
            get { return mAttributes; }
            set { mAttributes = value; }
        }
    }
}
