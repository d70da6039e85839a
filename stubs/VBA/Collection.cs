// Stand-in for the VBA runtime's Collection (VBA.Collection) and for the COM helper that makes one
// (VBACollectionFactory): a one-based keyed collection, kept in the VB runtime's Collection.
using System.Collections;

namespace VBA
{
    public class Collection : IEnumerable
    {
        private readonly Microsoft.VisualBasic.Collection _items = new Microsoft.VisualBasic.Collection();

        public void Add(object Item, object Key = null, object Before = null, object After = null)
        {
            _items.Add(Item, (string)Key, Before, After);
        }

        public int Count() { return _items.Count; }

        /// <summary>By one-based position or by key.</summary>
        public object Item(object Index)
        {
            return Index is string ? _items[(string)Index] : _items[System.Convert.ToInt32(Index)];
        }

        public void Remove(object Index)
        {
            if (Index is string) _items.Remove((string)Index); else _items.Remove(System.Convert.ToInt32(Index));
        }

        public IEnumerator GetEnumerator() { return _items.GetEnumerator(); }
    }
}

namespace VBACollectionFactory
{
    public class CollectionFactoryClass
    {
        public VBA.Collection NewVBACollection() { return new VBA.Collection(); }
    }
}
