// Stand-in for SharePoint's server object model (Microsoft.SharePoint.dll): the collection bases.
// Collections hold their objects in memory; they enumerate a snapshot, so a caller may add while walking.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Microsoft.SharePoint
{
    public abstract partial class SPBaseCollection : ICollection
    {
        public abstract int Count { get; }
        protected abstract IEnumerator GetEnumeratorCore();
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumeratorCore(); }
        object ICollection.SyncRoot { get { return this; } }
        bool ICollection.IsSynchronized { get { return false; } }
        public void CopyTo(Array array, int index)
        {
            foreach (object o in this) array.SetValue(o, index++);
        }
    }

    /// <summary>Typed in-memory collection used by every SP*Collection of this stand-in.</summary>
    public abstract partial class SPStoreCollection<T> : SPBaseCollection, IEnumerable<T> where T : class
    {
        internal readonly List<T> Items = new List<T>();

        protected SPStoreCollection() { }
        protected SPStoreCollection(IEnumerable<T> items) { if (items != null) Items.AddRange(items); }

        public override int Count { get { return Items.Count; } }
        public virtual T this[int index] { get { return Items[index]; } }
        /// <summary>As SharePoint's SPBaseCollection: an untyped enumerator (foreach casts each element).</summary>
        public IEnumerator GetEnumerator() { return Snapshot(); }
        internal IEnumerator<T> Snapshot() { return Items.ToList().GetEnumerator(); }
        protected override IEnumerator GetEnumeratorCore() { return Snapshot(); }
        IEnumerator<T> IEnumerable<T>.GetEnumerator() { return Snapshot(); }

        internal T AddItem(T item) { Items.Add(item); return item; }
        internal void RemoveItem(T item) { Items.Remove(item); }
        internal T Find(Func<T, bool> match) { return Items.FirstOrDefault(match); }
        internal T FindOrThrow(Func<T, bool> match, string key)
        {
            T found = Items.FirstOrDefault(match);
            if (found == null) throw new ArgumentException("Value does not fall within the expected range: " + key);
            return found;
        }
        internal static bool Same(string a, string b) { return string.Equals(a, b, StringComparison.OrdinalIgnoreCase); }
    }

    /// <summary>A collection whose enumerator is typed, as SharePoint's persisted-object and
    /// server-product collections are.</summary>
    public abstract partial class SPTypedCollection<T> : SPStoreCollection<T> where T : class
    {
        protected SPTypedCollection() { }
        protected SPTypedCollection(IEnumerable<T> items) : base(items) { }
        public new IEnumerator<T> GetEnumerator() { return Snapshot(); }
    }
}
