/*
 * Holds one editable grid value per attribute reference of a block reference, plus two subclasses
 * for numeric and text entries that stand for block position and dynamic properties instead of
 * attributes. Each object keeps the value read from the drawing (mValue, mtextCode) apart from the
 * user's pending edit (editedvalue, editedmtextcode). LoadToCell binds it to a grid cell,
 * LoadFromCell and SetValue record edits, and Apply writes the edit into the drawing, after which
 * ChangeApplied folds the edit into the stored value. Position and dynamic-property entries are
 * built without a drawing object, so their handle stays zero.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Geometry;
using Toolbox;


namespace BrimeBex
{
    public class AttData
    {
        /// <summary>
        /// Owning block reference entry; the clone constructor re-points it to the new owner.
        /// </summary>
        public BrefData parent;

        public string tag;
        public string prompt;
        /// <summary>
        /// Set to " (n)" when a block carries the same tag more than once, so duplicates stay apart
        /// in TagFull; e.g. the third MARK gets " (3)" and TagFull gives "MARK (3)".
        /// </summary>
        public string tagsuffix;
        public string layer; 

        /// <summary>
        /// Value as last read from or written to the drawing; mtextCode is the raw text with field
        /// codes or formatting, and stays null when the text has neither.
        /// </summary>
        protected string mValue=null;
        protected string mtextCode = null;

        /// <summary>
        /// edited value
        /// if no edits are done , editedvalue = null;
        /// </summary>
        protected string editedvalue=null;
        /// <summary>
        /// Pending raw code; unlike editedvalue it mirrors mtextCode when nothing is edited, so it
        /// is non-null whenever the stored or edited text has a field or format.
        /// </summary>
        public string editedmtextcode;

        /// <summary>
        /// Handle of the attribute reference or attribute definition; Apply finds the drawing
        /// object by it, and a zero value marks position or dynamic-property entries.
        /// </summary>
        public Handle handle;

        /// <summary>
        /// Grid cell this entry was last loaded into; Apply and the subclass SetValue push results
        /// back into it.
        /// </summary>
        protected internal DataGridViewCell mCell;

        /// <summary>
        /// True for MText attributes, whose newlines are stored as \P and converted both ways on
        /// read and write.
        /// </summary>
        public bool isMultilines = false;

        public bool hasFields = false;
        public bool hasformat = false;

        /// <summary>
        /// list of selection rules
        /// </summary>
        public List<object> AllowedValues = null;

        /// <summary>
        /// Copies read state, pending edit, handle and flags, so the clone keeps any pending edit
        /// under the new parent; mCell is not copied, so the clone is bound to no cell until
        /// LoadToCell.
        /// </summary>
        protected AttData(AttData clonefrom,BrefData newparent)
        {
            parent = newparent;
            tag = clonefrom.tag;
            tagsuffix = clonefrom.tagsuffix;

            prompt = clonefrom.prompt;

            mValue = clonefrom.mValue;
            mtextCode = clonefrom.mtextCode;

            editedvalue = clonefrom.editedvalue;
            editedmtextcode = clonefrom.editedmtextcode;

            handle = clonefrom.handle;
            layer = clonefrom.layer;

            isMultilines = clonefrom.isMultilines;
            hasformat = clonefrom.hasformat;
            hasFields = clonefrom.hasFields;

            // The list is copied, so later changes to the clone's allowed values leave the source
            // untouched.
            if (clonefrom.AllowedValues != null)
            {
                AllowedValues = new List<object>();
                AllowedValues.AddRange(clonefrom.AllowedValues.ToArray());
            }
        }

        /// <summary>
        /// Subclasses override this so that cloning keeps the runtime type.
        /// </summary>
        internal virtual AttData CloneFor(BrefData newparent)
        {
            return new AttData(this, newparent);
        }

        /// <summary>
        /// Unit mode for numeric entries; plain attributes have none, so the getter returns null
        /// and the setter ignores the value.
        /// </summary>
        public virtual bool? Imperial
        { 
            get { return null; }
            set { }
        }

        public bool IsPositionOrDynProp { get { return handle.Value == 0; } }
        /// <summary>
        /// Upper-cases the tag with its duplicate suffix; e.g. tag "Mark" with suffix " (2)" gives
        /// "MARK (2)". BdefData uses this as the key for distinct tags.
        /// </summary>
        public string TagFull()
        {
            return (tag + tagsuffix).ToUpper();
        }

        // returns value from editedvalue if it overrides, otherwise it is the mValue
        public string Value
        {
            get
            {
                if (IsModified)
                    return editedvalue;

                return mValue;
            }
        }

        /// <summary>
        /// Replaces the stored value without touching the pending edit or the raw code.
        /// </summary>
        internal void SetRawValue(string value)
        {
            mValue = value;
        }
   


        /// <summary>
        /// when cell value is modified by user
        /// </summary>
        /// <param name="cell"></param>
        public virtual void LoadFromCell(DataGridViewCell cell)
        {
            // An empty cell is read as an empty string, and the current editedmtextcode is passed
            // on as the code, so SetValue keeps an existing field or format code.
            var val = cell.Value == null ? "" : cell.Value.ToString();
            SetValue(val, editedmtextcode);
        }

        /// <summary>
        /// when loading the attData values into datagridview
        /// </summary>
        /// <param name="cell"></param>
        public virtual void LoadToCell(DataGridViewCell cell , DataGridViewCellStyle style_cellhasformatorfield)
        {
            // Shows the effective value, pending edit first. The Tag lets grid handlers reach this
            // object, and mCell lets later writes update the cell.
            cell.Value = Value;
            cell.Tag = this;
            mCell = cell;

            // Cells whose text carries a field or custom format get the highlight style and a
            // tooltip.
            if (editedmtextcode != null)
            {
                cell.Style = style_cellhasformatorfield;
                cell.ToolTipText = "Attribute has field(s) and/or custom format.";
            }
        }

        /// <summary>
        /// can be from cell or from the datatable (when restoring from xls file)
        /// </summary>
        /// <param name="value"></param>
        /// <param name="textcode"></param>
        public virtual void SetValue(string value,string textcode)
        {
            // when value and textcode are not specified, it means it is not modified
            if (value == null && textcode == null)
            {
                editedvalue = null;
                editedmtextcode  = mtextCode;
                return;
            }

            // a null value counts as empty
            if (value == null) value = "";
            // With no separate code, the plain value itself is checked for field or format markup.
            if (string.IsNullOrEmpty(textcode)) textcode = value;

            bool _hasfield = AcadAttributeCommons.TextStringHasFields(textcode);
            bool _hasformat = AcadAttributeCommons.TextStringHasFormat(textcode);
            

            if (!(_hasfield || _hasformat)) { textcode = null; }; // textcode will be null if there is no field or format

            editedmtextcode = textcode;
            // if there is no change, then ignore
            if (mValue == value && textcode == mtextCode)
            {
                editedvalue = null;
                return;
            }

            editedvalue = AcadAttributeCommons.NormalizeText(value);

            return;
        }


        /// <summary>
        /// only for the purposes of showing in the color of the status bar
        /// </summary>
        public virtual bool IsModified { get { return editedvalue != null; } }

        /// <summary>
        /// is referred to while editing the attribute reference
        /// </summary>
        /// <returns></returns>
        public string Evaluate(string textcode)
        {
            // The stored code already maps to the stored value, so no field is evaluated.
            // Otherwise a temporary Field is built from the code and evaluated, and "###" is
            // returned when evaluation fails, throws or yields no value.
            if (textcode == mtextCode) { return mValue; }
            try
            {
                Field myfield = new Field(textcode);
                myfield.Evaluate();

                if (myfield.EvaluationStatus.Status.Equals(FieldEvaluationStatus.Success))
                {
                    return (myfield.Value)?.ToString() ??"###";
                }

            }
            catch 
            {

            }
            return "###"; 
        }

        public virtual void Apply(AttData att2, AcadDrawing mDwg, UnlockLayer unlockL,AcadBlockReference abref2 =null)
        {
            // Uses the drawing's open transaction. The attribute is found by the handle of att2,
            // and its layer is unlocked before the object is upgraded to write.
            Transaction tr = mDwg.Transaction;
            var att = Commons2.Handent(att2.handle.ToString(), mDwg) as AttributeReference;

            // unlock Layer
            unlockL.Unlock(att, tr);
            // open the object for write
            att.UpgradeOpen();

            // get a MText or Text to set the value to
            var v = Value;
            // When a field or format code is pending, the raw code is written instead of the plain
            // value so the drawing keeps the field or format.
            if (editedmtextcode != null)
                v = editedmtextcode;

            // CRLF pairs are converted, and bare CR only when no CRLF is present; e.g. "A\r\nB"
            // becomes "A\PB".
            if (isMultilines)
            {
                // converts to \P which is the escape char the attribute uses for newlines
                if (v.Contains("\r\n"))
                    v= v.Replace("\r\n", "\\P");
                else if(v.Contains("\r"))
                    v = v.Replace("\r", "\\P");
            }
            AcadAttributeCommons.SetTextForAttribute(att, v, tr, false);
            // Visible attributes are read back, so mValue and mtextCode reflect what the drawing
            // now holds, including evaluated fields, and the pending edit is cleared.
            if (!att.Invisible) ReadDbValues(att, mDwg);

            // After a read-back this keeps the re-read values, since Value is then mValue; for
            // invisible attributes it promotes the edit to the stored value.
            ChangeApplied();

            // Refreshes the bound cell with the value now stored.
            if(mCell != null)
                mCell.Value = this.Value;

        }

        /// <summary>
        /// Makes the pending edit the stored state and clears editedvalue, so IsModified turns
        /// false; the pending code becomes the stored code.
        /// </summary>
        public virtual void ChangeApplied()
        {
            mValue = Value;
            mtextCode = editedmtextcode;
            editedvalue = null;
        }

        /// <summary>
        /// Bare constructor for subclasses that fill their own fields; the handle stays zero.
        /// </summary>
        internal AttData(BrefData brefD)
        {
            parent = brefD;
        }

        /// <summary>
        /// create from an existing block
        /// </summary>
        public AttData( AttributeReference attref, BrefData brefD,int counttags,string attdefprompt,AcadDrawing mDwg)
        {
            // ReadDbValues fills values, flags and handle from the reference, and counttags gives
            // the duplicate suffix.
            parent = brefD;

            prompt = attdefprompt;
            layer = attref.Layer;
            tag = attref.Tag;
            
            ReadDbValues(attref, mDwg);

            if (counttags > 1) tagsuffix = " (" + counttags + ")";

        }

        void ReadDbValues(AttributeReference attref, AcadDrawing mDwg)
        {
            // For fielded MText attributes the field object is opened in a short transaction to
            // get its code and its evaluated string; otherwise the MText contents serve as both
            // code and value.
            if (attref.IsMTextAttribute)
            {
                isMultilines = true;
                if (attref.HasFields)
                {
                    ObjectId fieldId = attref.GetField();
                    if (fieldId.IsValid)
                    {
                        using (Transaction tr = mDwg.Database.TransactionManager.StartTransaction())
                        {
                            var field = tr.GetObject(fieldId, OpenMode.ForRead) as Field;
                            mtextCode = field.GetFieldCode();
                            mValue = field.GetStringValue();
                            // Aborting is enough because the field was only read.
                            tr.Abort();
                        }
                    }
                    hasFields = true;
                }
                else
                {
                    mtextCode = attref.MTextAttribute.Contents;
                    hasFields = AcadAttributeCommons.TextStringHasFields(mtextCode);
                    mValue = mtextCode;
                }
                // convert the \P back to string newlines
                mValue = mValue.Replace("\\P", "\r\n");
                // Format is judged from the MText contents even when the value came from a field.
                hasformat = AcadAttributeCommons.TextStringHasFormat(attref.MTextAttribute.Contents);
            }
            else
            {
                // hasformat cannot be determined by the Text Class
                mtextCode = attref.TextString;
                if (attref.HasFields)
                {
                    ObjectId fieldId = attref.GetField();
                    if (fieldId.IsValid)
                    {
                        using (Transaction tr = mDwg.Database.TransactionManager.StartTransaction())
                        {
                            Field field = tr.GetObject(fieldId, OpenMode.ForRead) as Field;
                            mtextCode = field.GetFieldCode();
                            mValue = field.GetStringValue();
                        }
                    }
                    hasFields = true;
                }
                else
                {
                    hasFields = AcadAttributeCommons.TextStringHasFields(mtextCode);
                    mValue = attref.TextString;
                }

                mValue = attref.TextString;
                // When the text reads "####", the field is converted to plain text and the text
                // read again; a failure leaves the value as it was.
                if (mValue == "####")
                {
                    try
                    {
                        attref.UpgradeOpen();
                        attref.ConvertFieldToText();
                        mValue = attref.TextString;
                    }
                    catch
                    {

                    }
                }

            }
            // Text without field or format keeps no raw code, the same rule SetValue applies.
            if (!hasFields && !hasformat) mtextCode = null;
            // use TextString.Contains() for Is there ANY field or text format
            // use IsMultilines for use of \P for newlines (attribute defintion MTEXT flag)

            handle = attref.Handle;
            // Resets the pending state, so the entry reads as unmodified after every read.
            editedmtextcode = mtextCode;
            editedvalue = null;
        }

        /// <summary>
        /// create from an attribute definition
        /// </summary>
        public AttData(AttributeDefinition attdef, BrefData brefD, int counttags, string textstring, string textcodestring)
        {
            // Builds an entry from an attribute definition; the caller supplies the text and its
            // raw code, and the handle is that of the definition.
            parent = brefD;
            tag = attdef.Tag;
            prompt = attdef.Prompt;

            mValue = textstring;
            mtextCode = textcodestring;
            hasFields = AcadAttributeCommons.TextStringHasFields(mtextCode);
            hasformat = AcadAttributeCommons.TextStringHasFormat(mtextCode);
            layer = attdef.Layer;

            if (!hasFields && !hasformat) mtextCode = null;
            editedmtextcode = mtextCode;
            handle = attdef.Handle;

            if (counttags > 1) tagsuffix = " (" + counttags + ")";
        }

    }

    /// <summary>
    /// Numeric entry for a block's position coordinates or a numeric dynamic property. mDoubleValue
    /// holds the number, and mValue holds its text as ValueToString formats it for the current
    /// Imperial mode.
    /// </summary>
    public class AttData_Ex_Double : AttData
    {

        public double mDoubleValue = 0.0;

        bool? imperial = null;
        public override bool? Imperial
        {
            get { return imperial; }
            set
            {
                // Changing the unit mode reformats the stored number and any pending edit in the
                // new mode.
                imperial = value;
                mValue = dgvAttributesSpreadsheet.ValueToString(mDoubleValue, Imperial);
                ConvertInvariant();
            }
        }
        /// <summary>
        /// Turns a pending edit into a double with ValX and writes it back in the display format,
        /// so an edit is held in the same form as mValue; text that fails to convert is left as
        /// typed.
        /// </summary>
        void ConvertInvariant()
        {
            try
            {
                bool flag = false;
                double d = 0;
                if (editedvalue != null)
                {
                    try
                    {
                        d = Toolbox.Commons4.ValX(editedvalue, ref flag);
                        editedvalue = dgvAttributesSpreadsheet.ValueToString(d, Imperial);
                    }
                    catch
                    { }
                }
             }
             catch (System.Exception)
             {
                    throw;
             }
        }
        

        bool isAngular = false;
        public bool IsAngular { get { return isAngular; } set { isAngular = value; } }

        private AttData_Ex_Double(AttData_Ex_Double clonefrom, BrefData newparent)
                :base(clonefrom, newparent)
        {
            // The number and unit mode are copied here; the base copy brings the text and any
            // pending edit.
            mDoubleValue = clonefrom.mDoubleValue;
            imperial = clonefrom.imperial;
        }
        internal override AttData CloneFor(BrefData newparent)
        {
            return new AttData_Ex_Double(this, newparent);
        }
        public AttData_Ex_Double(BrefData brefD,double Value, string ColumnHeaderAsTag, bool? Imperial =null):base(brefD)
        {
            mDoubleValue = Value;
            // Assigning through the property runs its setter, which formats mValue from the number
            // set just above.
            this.Imperial = Imperial;
            layer = brefD.layer;
           
            mValue = dgvAttributesSpreadsheet.ValueToString(mDoubleValue,this.Imperial);
            // The column header serves as the tag and the suffix is empty, since these entries are
            // not attributes.
            tag = ColumnHeaderAsTag;
            tagsuffix = "";

            AllowedValues = new List<object>();
        }

        public override void ChangeApplied()
        {
            bool flag = false;
            // Converts the effective value back into mDoubleValue and reformats it; e.g. an edit
            // of "12.5" gives mDoubleValue 12.5 and mValue its formatted text.
            mDoubleValue = Commons4.ValX(Value,ref flag );
            mValue = dgvAttributesSpreadsheet.ValueToString(mDoubleValue,this.Imperial);
            editedvalue = null;
        }

        public override void SetValue(string value, string textcode)
        {
            // when value and textcode are not specified, it means it is not modified
            if (value == null )
            {
                // The textcode is ignored here. A null value, or one equal to the stored text,
                // clears the edit.
                editedvalue = null;
                return;
            }
            if (mValue == value )
            {
                editedvalue = null;
                return;
            }

            // A new edit is normalised by ConvertInvariant and shown in the bound cell.
            if(editedvalue!=value)
            {
                editedvalue = value;
                ConvertInvariant();
                if (mCell != null)
                    mCell.Value = editedvalue;
            }
           

            return;
        }

        public override void Apply(AttData att2, AcadDrawing mDwg, UnlockLayer unlockL, AcadBlockReference abref2 = null)
        {

            try
            {
                // Commits first, so mDoubleValue holds the edited number before it is written to
                // the block.
                ChangeApplied();
                
                abref2.BlockReference.UpgradeOpen();
                Point3d pos = abref2.BlockReference.Position;
                // The three position tags change one coordinate and keep the others; e.g.
                // "~*Position Y" with 20 and position (5,0,0) gives (5,20,0). Any other tag is
                // taken as a dynamic property name.
                switch(att2.tag)
                {
                    case "~*Position X":
                        pos = new Point3d(mDoubleValue, pos.Y, pos.Z);
                        PositionRefBlock(abref2, pos);
                        break;
                    case "~*Position Y":
                        pos = new Point3d(pos.X, mDoubleValue, pos.Z);
                        PositionRefBlock(abref2, pos);
                        break;
                    case "~*Position Z":
                        pos = new Point3d(pos.X, pos.Y, mDoubleValue);
                        PositionRefBlock(abref2, pos);
                        break;
                    default:
                        abref2.SetDynProp(BrefData.TagFromDynamicProp(tag), mDoubleValue);
                        break;
                }
            }
            catch (System.Exception e)
            {
                DwgData.pLogging("Exception while updating " + tag + "!\n " + e.Message, true);
            }
            
        }

        void PositionRefBlock(AcadBlockReference abref2, Point3d pos)
        {
            try
            {
                // Moves the reference by a displacement from its current insertion point to the
                // target; errors are logged with the block name instead of thrown.
                var mov = Matrix3d.Displacement(abref2.BlockReference.Position.GetVectorTo(pos));
                abref2.BlockReference.TransformBy(mov);
            }
            catch (System.Exception e)
            {
                DwgData.pLogging("Exception while updating the position for " + abref2.BlockReference.BlockName + "!\n " + e.Message, true);
            }
        }
    }

    /// <summary>
    /// Text entry for a string-valued dynamic property; it has no number and no unit mode.
    /// </summary>
    public class AttData_Ex_String : AttData
    {
        private AttData_Ex_String(AttData_Ex_String clonefrom, BrefData newparent)
                : base(clonefrom, newparent)
        { 
        }
        internal override AttData CloneFor(BrefData newparent)
        {
            return new AttData_Ex_String(this, newparent);
        }
        public AttData_Ex_String(BrefData brefD, string Value, string ColumnHeaderAsTag):base(brefD)
        {
            mValue = Value ;
            layer = brefD.layer;
            tag = ColumnHeaderAsTag;
            tagsuffix = "";

            AllowedValues = new List<object>();
        }

        public override void SetValue(string value, string textcode)
        {
            // when value and textcode are not specified, it means it is not modified
            if (value == null)
            {
                // A null value clears the edit; an edit equal to the pending one is left alone,
                // and one equal to the stored text clears it.
                editedvalue = null;
                return;
            }
            if (editedvalue == value)
            {
                // dont need to set value, I was trying to prevent cirular invokations but it calls back on itself (the custom func)
            }
            else
            {

                if (mValue == value)
                {
                    editedvalue = null;
                    return;
                }
                editedvalue = value;
                
            }


            return;
        }

        public override void Apply(AttData att2, AcadDrawing mDwg, UnlockLayer unlockL, AcadBlockReference abref2 = null)
        {

            abref2.BlockReference.UpgradeOpen();
            // Sets the dynamic property named by the tag to the effective text, then commits and
            // refreshes the bound cell.
            abref2.SetDynProp(BrefData.TagFromDynamicProp(tag), Value);


            ChangeApplied();
            if (mCell != null)
                mCell.Value = Value;
        }
    }
}
