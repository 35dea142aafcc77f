// Stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.DatabaseServices): a drawing database held in
// memory, with only the members this project calls and those its tests use to build a drawing. It
// has no drawing files, no display, no undo and no checks of open modes.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum OpenMode { ForRead, ForWrite }
    public enum AnnotativeStates { NotApplicable, False, True }
    public enum TextHorizontalMode { TextLeft, TextCenter, TextRight, TextAlign, TextMid, TextFit }
    public enum TextVerticalMode { TextBase, TextBottom, TextVerticalMid, TextTop }
    public enum AttachmentPoint { TopLeft = 1, MiddleCenter = 5, BaseLeft = 10 }
    [Flags] public enum FieldCodeFlags { AddMarkers = 1, FieldCode = 2, EvaluatedText = 4, EscapeBackslash = 8 }
    public enum FieldEvaluationStatus { NotYetEvaluated = 1, Success = 2, OtherError = 64 }

    /// <summary>Names an object of a database; one id always gives the same object.</summary>
    public struct ObjectId : IEquatable<ObjectId>
    {
        internal readonly DBObject Target;
        internal ObjectId(DBObject target) { Target = target; }
        public static readonly ObjectId Null;
        public bool IsNull => Target == null;
        public bool IsValid => Target != null;
        public bool IsErased => Target != null && Target.IsErased;
        public RXClass ObjectClass => new RXClass(Target?.DxfName);
        public bool Equals(ObjectId other) => ReferenceEquals(Target, other.Target);
        public override bool Equals(object obj) => obj is ObjectId other && Equals(other);
        public override int GetHashCode() => Target?.GetHashCode() ?? 0;
        public static bool operator ==(ObjectId a, ObjectId b) => a.Equals(b);
        public static bool operator !=(ObjectId a, ObjectId b) => !a.Equals(b);
        public override string ToString() => "(" + (Target?.IdNumber ?? 0) + ")";
    }

    public struct Handle
    {
        public Handle(long value) { Value = value; }
        public long Value { get; }
        public override string ToString() => Value.ToString("X");
    }

    public class ObjectIdCollection : List<ObjectId>
    {
        public ObjectIdCollection(ObjectId[] values) : base(values) { }
    }

    public class Database : DisposableWrapper
    {
        // Ids are unique across databases, as AutoCAD's are addresses, and as long as theirs.
        static long nextIdNumber = 8796093022208;
        internal readonly List<DBObject> Objects = new List<DBObject>();

        /// <summary>Builds an empty drawing: the block and layer tables, layer "0", model space and one paper-space layout.</summary>
        public Database(bool buildDefaultDrawing, bool noDocument)
        {
            // Both arguments are ignored and these records are always made, whereas AutoCAD, given
            // buildDefaultDrawing false, leaves the database empty so that a drawing file can be
            // read into it.
            BlockTableId = Add(new BlockTable(), ObjectId.Null);
            LayerTableId = Add(new LayerTable(), ObjectId.Null);
            ((LayerTable)LayerTableId.Target).Add(new LayerTableRecord { Name = "0" });
            AddSpace(BlockTableRecord.ModelSpace, 0);
            AddSpace(BlockTableRecord.PaperSpace, 1);
        }

        void AddSpace(string name, int tabOrder)
        {
            var space = new BlockTableRecord { Name = name };
            ((BlockTable)BlockTableId.Target).Add(space);
            space.LayoutId = Add(new Layout { TabOrder = tabOrder }, ObjectId.Null);
        }

        public ObjectId BlockTableId { get; }
        public ObjectId LayerTableId { get; }
        public TransactionManager TransactionManager { get; } = new TransactionManager();
        public ObjectContextManager ObjectContextManager { get; } = new ObjectContextManager();

        public bool TryGetObjectId(Handle objHandle, out ObjectId id)
        {
            id = Objects.FirstOrDefault(o => o.Handle.Value == objHandle.Value)?.ObjectId ?? ObjectId.Null;
            return id.IsValid;
        }

        /// <summary>Makes an object resident: it gets its id, handle and owner, and an entity with no layer goes on layer "0".</summary>
        internal ObjectId Add(DBObject value, ObjectId ownerId)
        {
            value.Database = this;
            value.OwnerId = ownerId;
            value.Handle = new Handle(Objects.Count + 1);
            value.IdNumber = nextIdNumber++;
            if (value is Entity entity && entity.LayerId.IsNull)
                entity.LayerId = ((LayerTable)LayerTableId.Target)["0"];
            Objects.Add(value);
            return value.ObjectId;
        }
    }

    public static class HostApplicationServices
    {
        public static Database WorkingDatabase { get; set; }
    }

    public class TransactionManager
    {
        public Transaction StartTransaction() => new Transaction();
    }

    /// <summary>Gives the stored objects themselves; committing and aborting change nothing.</summary>
    public class Transaction : DisposableWrapper
    {
        public DBObject GetObject(ObjectId id, OpenMode mode) => id.Target ?? throw new ArgumentException("eNullObjectId");
        /// <summary>
        /// The openErased argument is ignored, so erased objects open here either way; AutoCAD
        /// throws when an erased object is opened without openErased set to true.
        /// </summary>
        public DBObject GetObject(ObjectId id, OpenMode mode, bool openErased) => GetObject(id, mode);
        /// <summary>
        /// The body is empty; in AutoCAD this call makes the transaction take the new object, so
        /// that it is committed or aborted along with the transaction's other changes.
        /// </summary>
        public void AddNewlyCreatedDBObject(DBObject obj, bool add) { }
        public void Commit() { }
        /// <summary>
        /// AutoCAD's Abort undoes the changes made through the transaction, but here every edit has
        /// already been made on the stored object itself and stays after an abort.
        /// </summary>
        public void Abort() { }
    }

    public abstract class DBObject : DisposableWrapper
    {
        // The name under which the project's code finds an object's fields in its extension dictionary.
        const string FieldDictionaryName = ")ACFD_FIELD";
        readonly List<ObjectContext> contexts = new List<ObjectContext>();
        Field attachedField;

        internal long IdNumber;
        internal virtual string DxfName => GetType().Name.ToUpperInvariant();
        public ObjectId ObjectId => Database == null ? ObjectId.Null : new ObjectId(this);
        public ObjectId Id => ObjectId;
        public Handle Handle { get; internal set; }
        public Database Database { get; internal set; }
        public ObjectId OwnerId { get; internal set; }
        public ObjectId ExtensionDictionary { get; private set; }
        public bool IsErased { get; private set; }
        public AnnotativeStates Annotative { get; set; } = AnnotativeStates.False;

        public void UpgradeOpen() { }
        public void Erase(bool erasing) => IsErased = erasing;

        public bool HasContext(ObjectContext context) => contexts.Contains(context);
        public void AddContext(ObjectContext context) { if (!HasContext(context)) contexts.Add(context); }
        public void RemoveContext(ObjectContext context) => contexts.Remove(context);

        public bool HasFields => attachedField != null;
        public ObjectId GetField() => attachedField?.ObjectId ?? ObjectId.Null;

        /// <summary>Attaches the field as this object's text; a resident object also files it in its extension dictionary.</summary>
        public ObjectId SetField(Field value)
        {
            RemoveField();
            attachedField = value;
            if (Database != null)
            {
                if (ExtensionDictionary.IsNull)
                    ExtensionDictionary = Database.Add(new DBDictionary(), ObjectId);
                var dictionary = (DBDictionary)ExtensionDictionary.Target;
                if (!dictionary.Contains(FieldDictionaryName))
                    dictionary.SetAt(FieldDictionaryName, new DBDictionary());
                ((DBDictionary)dictionary.GetAt(FieldDictionaryName).Target).SetAt("TEXT", value);
            }
            return GetField();
        }

        public void RemoveField()
        {
            if (attachedField != null && ExtensionDictionary.IsValid)
                ((DBDictionary)((DBDictionary)ExtensionDictionary.Target).GetAt(FieldDictionaryName).Target).Remove("TEXT");
            attachedField = null;
        }

        /// <summary>The value of an attached field that evaluated, which the object shows as its text; else null.</summary>
        internal string FieldValue => attachedField?.EvaluationStatus.Status == FieldEvaluationStatus.Success ? attachedField.GetStringValue() : null;
        internal string FieldCode => attachedField?.GetFieldCode();
    }

    public abstract class Entity : DBObject
    {
        public ObjectId LayerId { get; set; }
        public string Layer
        {
            get => LayerId.IsNull ? "" : ((LayerTableRecord)LayerId.Target).Name;
            set => LayerId = ((LayerTable)(Database ?? HostApplicationServices.WorkingDatabase).LayerTableId.Target)[value];
        }
        public bool ForceAnnoAllVisible { get; set; }
    }

    public class DBText : Entity
    {
        string text = "";
        /// <summary>Shows an attached field's value once it evaluated; setting the text removes the field.</summary>
        public string TextString { get => FieldValue ?? text; set { text = value; RemoveField(); } }
        public Point3d Position { get; set; }
        public Point3d AlignmentPoint { get; set; }
        public double Height { get; set; }
        public ObjectId TextStyleId { get; set; }
        public TextHorizontalMode HorizontalMode { get; set; }
        public TextVerticalMode VerticalMode { get; set; }
        public AttachmentPoint Justify { get; set; }
        public double Thickness { get; set; }
        public string getTextWithFieldCodes() => FieldCode ?? TextString;
        public void ConvertFieldToText() => TextString = TextString;
    }

    public class MText : Entity
    {
        public const string StackStart = "\\S", FontChange = "\\F", ObliqueChange = "\\Q", WidthChange = "\\W",
            HeightChange = "\\H", ColorChange = "\\C", UnderlineOn = "\\L", AlignChange = "\\A", OverlineOn = "\\O",
            NonBreakSpace = "\\~", StrikethroughOn = "\\K";
        string contents = "";
        public string Contents { get => FieldValue ?? contents; set { contents = value; RemoveField(); } }
        public string Text => Contents;
        public Point3d Location { get; set; }
        public string getMTextWithFieldCodes() => FieldCode ?? Contents;
    }

    public class AttributeDefinition : DBText
    {
        public string Tag { get; set; }
        public string Prompt { get; set; }
        public bool Constant { get; set; }
        public bool Invisible { get; set; }
        public bool IsMTextAttributeDefinition { get; set; }
    }

    public class AttributeReference : DBText
    {
        MText mtext;
        public string Tag { get; set; }
        public bool Invisible { get; set; }
        public bool IsMTextAttribute { get; set; }
        public MText MTextAttribute { get => mtext ?? (mtext = new MText { Contents = TextString }); set => mtext = value; }

        /// <summary>Copies the definition's tag, text, placement and style, placed through the transform.</summary>
        public void SetAttributeFromBlock(AttributeDefinition attributeDefinition, Matrix3d blockTransform)
        {
            var d = attributeDefinition;
            Tag = d.Tag;
            TextString = d.TextString;
            Invisible = d.Invisible;
            IsMTextAttribute = d.IsMTextAttributeDefinition;
            Position = d.Position.TransformBy(blockTransform);
            AlignmentPoint = d.AlignmentPoint.TransformBy(blockTransform);
            Height = d.Height;
            TextStyleId = d.TextStyleId;
            HorizontalMode = d.HorizontalMode;
            VerticalMode = d.VerticalMode;
            Justify = d.Justify;
            Thickness = d.Thickness;
            LayerId = d.LayerId;
        }

        /// <summary>The stand-in keeps the multiline text as it is; there is nothing to redraw.</summary>
        public void UpdateMTextAttribute() { }
    }

    public class BlockReference : Entity
    {
        public BlockReference(Point3d position, ObjectId blockTableRecord)
        {
            Position = position;
            BlockTableRecord = blockTableRecord;
            AttributeCollection = new AttributeCollection(this);
        }

        internal override string DxfName => "INSERT";
        public Point3d Position { get; set; }
        public ObjectId BlockTableRecord { get; }
        /// <summary>The stand-in has no dynamic blocks made anonymous, so this is the block itself.</summary>
        public ObjectId DynamicBlockTableRecord => BlockTableRecord;
        public string Name => ((BlockTableRecord)BlockTableRecord.Target).Name;
        public string BlockName => ((BlockTableRecord)OwnerId.Target).Name;
        public AttributeCollection AttributeCollection { get; }
        public DynamicBlockReferencePropertyCollection DynamicBlockReferencePropertyCollection { get; } = new DynamicBlockReferencePropertyCollection();
        public Matrix3d BlockTransform => Matrix3d.Displacement(Position.GetAsVector());
        public void TransformBy(Matrix3d transform) => Position = Position.TransformBy(transform);
    }

    /// <summary>Holds the ids of a reference's attributes, erased ones included.</summary>
    public class AttributeCollection : IEnumerable
    {
        readonly BlockReference owner;
        readonly List<ObjectId> ids = new List<ObjectId>();
        internal AttributeCollection(BlockReference owner) { this.owner = owner; }

        public ObjectId AppendAttribute(AttributeReference attributeReference)
        {
            ids.Add(owner.Database.Add(attributeReference, owner.ObjectId));
            return attributeReference.ObjectId;
        }

        public IEnumerator GetEnumerator() => ids.GetEnumerator();
    }

    /// <summary>A reference's dynamic properties; a caller that builds a drawing adds them.</summary>
    public class DynamicBlockReferencePropertyCollection : List<DynamicBlockReferenceProperty> { }

    public class DynamicBlockReferenceProperty
    {
        public DynamicBlockReferenceProperty(string propertyName, object value) { PropertyName = propertyName; Value = value; }
        public string PropertyName { get; }
        public object Value { get; set; }
    }

    public class MLeader : Entity
    {
        readonly Dictionary<ObjectId, AttributeReference> blockAttributes = new Dictionary<ObjectId, AttributeReference>();
        public ObjectId BlockContentId { get; set; }
        public AttributeReference GetBlockAttribute(ObjectId attDefId) => blockAttributes.TryGetValue(attDefId, out var a) ? a : null;
        public void SetBlockAttribute(ObjectId attDefId, AttributeReference attRef) => blockAttributes[attDefId] = attRef;
    }

    public abstract class SymbolTableRecord : DBObject
    {
        public string Name { get; set; }
    }

    /// <summary>Records by name, compared without case, in the order they were added.</summary>
    public abstract class SymbolTable : DBObject, IEnumerable
    {
        readonly List<ObjectId> records = new List<ObjectId>();
        /// <summary>
        /// A missing name throws the InvalidOperationException of First here, whereas AutoCAD
        /// throws its own runtime exception for a key that is not found.
        /// </summary>
        public ObjectId this[string key] => records.First(id => string.Equals(((SymbolTableRecord)id.Target).Name, key, StringComparison.OrdinalIgnoreCase));

        public ObjectId Add(SymbolTableRecord value)
        {
            // A second record with a name already in the table is simply added here, whereas
            // AutoCAD throws on a duplicate record name; after such a duplicate, the indexer finds
            // only the first record with that name.
            records.Add(Database.Add(value, ObjectId));
            return value.ObjectId;
        }

        public IEnumerator GetEnumerator() => records.GetEnumerator();
    }

    public class BlockTable : SymbolTable { }
    public class LayerTable : SymbolTable { }

    public class LayerTableRecord : SymbolTableRecord
    {
        public bool IsLocked { get; set; }
    }

    public class BlockTableRecord : SymbolTableRecord, IEnumerable
    {
        public const string ModelSpace = "*Model_Space", PaperSpace = "*Paper_Space";
        readonly List<ObjectId> entities = new List<ObjectId>();

        public ObjectId LayoutId { get; internal set; }
        public bool IsLayout => LayoutId.IsValid;
        public bool IsAnonymous => Name.StartsWith("*") && !IsLayout;
        public bool HasAttributeDefinitions => entities.Any(id => id.Target is AttributeDefinition && !id.IsErased);

        public ObjectId AppendEntity(Entity entity)
        {
            entities.Add(Database.Add(entity, ObjectId));
            return entity.ObjectId;
        }

        /// <summary>The references of this block anywhere in the drawing, in the order they were made.</summary>
        public ObjectIdCollection GetBlockReferenceIds(bool directOnly, bool forceValidity) =>
            new ObjectIdCollection(Database.Objects.OfType<BlockReference>().Where(b => b.BlockTableRecord == ObjectId && !b.IsErased).Select(b => b.ObjectId).ToArray());

        public IEnumerator GetEnumerator() => entities.Where(id => !id.IsErased).GetEnumerator();
    }

    public class Layout : DBObject
    {
        public int TabOrder { get; set; }
    }

    public class DBDictionary : DBObject, IEnumerable
    {
        /// <summary>
        /// These keys use the default comparer, so they match case-sensitively, and GetAt throws
        /// KeyNotFoundException for a missing key; AutoCAD compares dictionary keys without case
        /// and throws its own runtime exception instead.
        /// </summary>
        readonly Dictionary<string, ObjectId> entries = new Dictionary<string, ObjectId>();
        public bool Contains(string searchKey) => entries.ContainsKey(searchKey);
        public ObjectId GetAt(string entryName) => entries[entryName];
        public ObjectId SetAt(string searchKey, DBObject newValue) => entries[searchKey] = newValue.Database != null ? newValue.ObjectId : Database.Add(newValue, ObjectId);
        public void Remove(string key) => entries.Remove(key);
        public IEnumerator GetEnumerator() => entries.Values.Select(id => new DBDictionaryEntry(id)).GetEnumerator();
    }

    public struct DBDictionaryEntry
    {
        internal DBDictionaryEntry(ObjectId value) { Value = value; }
        public ObjectId Value { get; }
    }

    public class FieldEvaluationStatusResult
    {
        internal FieldEvaluationStatusResult(FieldEvaluationStatus status) { Status = status; }
        public FieldEvaluationStatus Status { get; }
    }

    /// <summary>
    /// A field holds its code. Evaluating keeps the text outside %&lt;...&gt;% and reads object-property
    /// fields from their object; any other field fails.
    /// </summary>
    public class Field : DBObject
    {
        static readonly Regex ObjectProperty = new Regex(@"%<\\AcObjProp Object\(%<\\_ObjId (\d+)>%\)\.(\w+)>%");
        string code;

        public Field(string value) { code = value; }
        public object Value { get; private set; }
        public FieldEvaluationStatusResult EvaluationStatus { get; private set; } = new FieldEvaluationStatusResult(FieldEvaluationStatus.NotYetEvaluated);
        public string GetFieldCode() => code;
        /// <summary>With EvaluatedText, the field's value as the text shows it (empty before it is evaluated); else its code.</summary>
        public string GetFieldCode(FieldCodeFlags flags) => (flags & FieldCodeFlags.EvaluatedText) != 0 ? GetStringValue() ?? "" : code;
        public string GetStringValue() => Value as string;

        public void SetFieldCode(string fieldCode)
        {
            code = fieldCode;
            EvaluationStatus = new FieldEvaluationStatusResult(FieldEvaluationStatus.NotYetEvaluated);
        }

        /// <summary>Reads each object from the field's database, else from the working one.</summary>
        public void Evaluate()
        {
            var database = Database ?? HostApplicationServices.WorkingDatabase;
            try
            {
                var text = ObjectProperty.Replace(code, m =>
                {
                    var source = database.Objects.First(o => o.IdNumber == long.Parse(m.Groups[1].Value));
                    return source.GetType().GetProperty(m.Groups[2].Value).GetValue(source).ToString();
                });
                if (text.Contains("%<"))
                    throw new ArgumentException("eInvalidCode");
                Value = text;
                EvaluationStatus = new FieldEvaluationStatusResult(FieldEvaluationStatus.Success);
            }
            catch (System.Exception)
            {
                Value = null;
                EvaluationStatus = new FieldEvaluationStatusResult(FieldEvaluationStatus.OtherError);
            }
        }
    }

    public class ObjectContext
    {
        public string Name { get; set; }
    }

    public class AnnotationScale : ObjectContext { }

    public class ObjectContextCollection : IEnumerable
    {
        readonly List<ObjectContext> contexts = new List<ObjectContext>();
        public ObjectContext CurrentContext { get; set; }
        public void AddContext(ObjectContext context) => contexts.Add(context);
        public IEnumerator GetEnumerator() => contexts.GetEnumerator();
    }

    /// <summary>Keeps a collection per name; a new one holds the scale 1:1, which is current.</summary>
    public class ObjectContextManager
    {
        readonly Dictionary<string, ObjectContextCollection> collections = new Dictionary<string, ObjectContextCollection>();

        public ObjectContextCollection GetContextCollection(string name)
        {
            if (!collections.TryGetValue(name, out var collection))
            {
                collection = collections[name] = new ObjectContextCollection { CurrentContext = new AnnotationScale { Name = "1:1" } };
                collection.AddContext(collection.CurrentContext);
            }
            return collection;
        }
    }
}
