// Stand-in for Microsoft Office's shared COM library (Microsoft.Office.Core) and the base of every object of
// the Word, Excel, PowerPoint and Access stand-ins in this assembly.
// Late binding: every object derives from OfficeObject (a DynamicObject). Members that are modelled are real
// .NET members and win; a name that is not modelled remembers what was set under it and otherwise answers a
// plain value (an empty string), so that scoring code reaching for it runs on.
// Collections are 1-based, with a default Item(index or name) and IEnumerable.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Dynamic;
using System.Linq;
using System.Runtime.CompilerServices;
// Collections hand their items out as dynamic (Object to Visual Basic), as the interop assemblies do for Object results.

namespace Microsoft.Office.Core
{
    public enum MsoTriState { msoTrue = -1, msoFalse = 0, msoCTrue = 1, msoTriStateToggle = -3, msoTriStateMixed = -2 }
    public enum MsoShapeType { msoAutoShape = 1, msoCallout = 2, msoChart = 3, msoComment = 4, msoFreeform = 5, msoGroup = 6, msoEmbeddedOLEObject = 7, msoFormControl = 8, msoLine = 9, msoLinkedOLEObject = 10, msoLinkedPicture = 11, msoOLEControlObject = 12, msoPicture = 13, msoPlaceholder = 14, msoTextEffect = 15, msoMedia = 16, msoTextBox = 17, msoTable = 19, msoSmartArt = 24 }

    /// <summary>Base of the stand-in's objects: real members first, other names from a bag or a plain value.</summary>
    public class OfficeObject : DynamicObject
    {
        readonly Dictionary<string, object> _bag = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        public virtual object Parent { get; set; }
        public virtual object Application { get; set; }
        public virtual object Creator { get { return 0; } }

        /// <summary>What a name that is not modelled answers.</summary>
        protected virtual object Plain(string name) { return ""; }

        protected object Get(string name)
        {
            object v;
            return _bag.TryGetValue(name, out v) ? v : Plain(name);
        }

        protected void Set(string name, object value) { _bag[name] = value; }

        public override bool TryGetMember(GetMemberBinder binder, out object result) { result = Get(binder.Name); return true; }
        public override bool TrySetMember(SetMemberBinder binder, object value) { Set(binder.Name, value); return true; }
        public override bool TryInvokeMember(InvokeMemberBinder binder, object[] args, out object result) { result = Get(binder.Name); return true; }
        public override bool TryGetIndex(GetIndexBinder binder, object[] indexes, out object result) { result = ""; return true; }
        public override bool TrySetIndex(SetIndexBinder binder, object[] indexes, object value) { return true; }
    }

    /// <summary>A 1-based collection: Item(index) or Item(name), Count, For Each.</summary>
    public class OfficeCollection<T> : OfficeObject, IEnumerable where T : class
    {
        protected readonly List<T> Items = new List<T>();

        public OfficeCollection() { }
        public OfficeCollection(IEnumerable<T> items) { Items.AddRange(items); }

        public virtual int Count { get { return Items.Count; } }

        /// <summary>The item comes back untyped (dynamic), so that callers in Visual Basic and C# reach its members late-bound.</summary>
        [IndexerName("Item")]
        public virtual dynamic this[object index]
        {
            get { return At(index); }
        }

        internal T At(object index)
        {
            {
                if (index is string && !IsNumber((string)index))
                {
                    T found = Items.FirstOrDefault(i => string.Equals(NameOf(i), (string)index, StringComparison.OrdinalIgnoreCase));
                    if (found == null) throw new ArgumentException("The item '" + index + "' is not in the collection.");
                    return found;
                }
                int n = Convert.ToInt32(index);
                if (n < 1 || n > Items.Count) throw new IndexOutOfRangeException("The index " + n + " is out of range (1 to " + Items.Count + ").");
                return Items[n - 1];
            }
        }
        internal T Last { get { return Items.Count == 0 ? null : Items[Items.Count - 1]; } }

        static bool IsNumber(string s) { int n; return int.TryParse(s, out n); }

        /// <summary>The name an item is found by.</summary>
        protected virtual string NameOf(T item)
        {
            var p = item.GetType().GetProperty("Name");
            return p == null ? null : Convert.ToString(p.GetValue(item, null));
        }

        public void Add(T item) { Items.Add(item); }
        internal void Append(T item) { Items.Add(item); }
        public void Remove(T item) { Items.Remove(item); }
        public IEnumerator GetEnumerator() { return Items.GetEnumerator(); }
    }

    /// <summary>Office's document property (BuiltInDocumentProperties("Title").Value).</summary>
    public class DocumentProperty : OfficeObject
    {
        public string Name { get; set; }
        public object Value { get; set; }
    }

    public class DocumentProperties : OfficeCollection<DocumentProperty>
    {
        public override dynamic this[object index]
        {
            get
            {
                if (index is string && !Items.Any(p => string.Equals(p.Name, (string)index, StringComparison.OrdinalIgnoreCase)))
                    Add(new DocumentProperty { Name = (string)index, Value = "" });
                return base[index];
            }
        }
    }
}
