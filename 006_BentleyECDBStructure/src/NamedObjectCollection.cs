using System;
using System.Collections.Generic;
using System.Xml;

namespace Bentley.EC.DBStructure
{
    /// <summary>
    /// Collection to hold NamedObject classes that are identified by unique name
    /// </summary>
    /// @CompilerInternal@
    [CLSCompliant(false)]
    public class NamedObjectCollection : System.Collections.IEnumerable
    {
        protected Type ElementType = typeof(NamedObject);

        List<NamedObject> _itemList;
        /// <summary>
        /// The dictionary is keyed by the upper-cased name and must always hold the same objects as
        /// _itemList. The list keeps the order, and the dictionary gives lookup by name.
        /// </summary>
        Dictionary<string, NamedObject> _itemHash;

        NameChangedEventHandler nameChanged;

        /// <summary>
        /// Creates a collection of named objects usiseful for derived classes
        /// that handle a specific type of objects
        /// </summary>
        public NamedObjectCollection()
        {
            _itemList = new List<NamedObject>();
            _itemHash = new Dictionary<string, NamedObject>();
            nameChanged = new NameChangedEventHandler( OnNameChanged );
        }

        /// <summary>
        /// Retrieves the number of items in the collection.
        /// </summary>
        public int Count
        {
            get { return _itemList.Count; }
        }

        public List<string> Names
        {
            get
            {
                List<string> names = new List<string>();
                // These names come from the dictionary keys, so they are upper-case and their
                // order is not guaranteed to follow the list order.
                names.AddRange(_itemHash.Keys);
                return names;
            }
        }

        public bool Contains(string name)
        {
            if (string.IsNullOrEmpty(name))
                return false;

            // The key is upper-cased to match how names are stored.
            return _itemHash.ContainsKey(name.ToUpper());
        }

        public int IndexOf(string name)
        {
            try
            {
                // Any lookup failure, including an unknown name or a null name, is reported as -1.
                return _itemList.IndexOf(this[name]);
            }
            catch (Exception)
            {
                return -1;
            }
        }

        /// <summary>
        /// Clears the list by removing all items
        /// </summary>
        public void Clear()
        {
            // Each item is removed through Remove, so ObjectRemoved fires for every item and each
            // name-change subscription is detached.
            while (Count > 0)
                Remove(this[0].Name);
        }

        public void ShiftUp(NamedObject[] objects)
        {
            int index;
            // Objects are processed in array order and each one moves a single step. An object
            // already at the top stays put, and one not in the collection is ignored.
            foreach (NamedObject namedObject in objects)
            {
                index = IndexOf(namedObject.Name);
                if (index > 0)
                    swap(index, index - 1);
            }
        }

        public void ShiftDown(NamedObject[] objects)
        {
            int index;
            NamedObject[] ordered = (NamedObject[])objects.Clone();
            Array.Sort(ordered, delegate(NamedObject a, NamedObject b) { return IndexOf(b.Name).CompareTo(IndexOf(a.Name)); });
            foreach (NamedObject namedObject in ordered)
            {
                index = IndexOf(namedObject.Name);
                // The last item stays in place, and an object not in the collection (index -1) is
                // ignored.
                if (index >= 0 && index != Count - 1)
                    swap(index, index + 1);
            }
        }

        void swap(int p1, int p2)
        {
            NamedObject temp = _itemList[p1];
            _itemList[p1] = _itemList[p2];
            _itemList[p2] = temp;
            // The event is raised after the swap, so the first argument is the object now at p1.
            RaiseOrderChanged(_itemList[p1], _itemList[p2]);
        }

        /// <summary>
        /// Returns an enumeration of all objects in the set.
        /// </summary>
        /// <returns></returns>
        public System.Collections.IEnumerator GetEnumerator()
        {
            return _itemList.GetEnumerator();
        }

        /// <summary>
        /// Event triggered when a new item is added.
        /// </summary>
        public event NamedObjectEventHandler ObjectAdded;

        /// <summary>
        /// Event triggered when an item is removed from the collection.
        /// </summary>
        public event NamedObjectEventHandler ObjectRemoved;

        /// <summary>
        /// Event triggered when two items swapped their positions
        /// </summary>
        public event NamedObjectSwappedEventHandler ItemsSwapped;

        void RaiseOrderChanged(NamedObject a, NamedObject b)
        {
            if (ItemsSwapped != null)
                ItemsSwapped(this, new NamedObjectSwappedEventArgs(a, b));
        }

        /// <summary>
        /// Raises the ObjectAdded event.
        /// </summary>
        /// <param name="namedObject"></param>
        protected void RaiseAdded(NamedObject namedObject)
        {
            if (this.ObjectAdded != null)
                ObjectAdded(this, new NamedObjectEventArgs(namedObject));
        }

        /// <summary>
        /// Raises the ObjectRemoved event.
        /// </summary>
        /// <param name="namedObject"></param>
        protected void RaiseRemoved(NamedObject namedObject)
        {
            if (this.ObjectRemoved != null)
                ObjectRemoved(this, new NamedObjectEventArgs(namedObject));
        }

        /// <summary>
        /// Handles name changes in the objects of the collection.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        void OnNameChanged(object sender, NameChangedEventArgs args)
        {
            // Only names this collection indexes are re-keyed. If the new name is already in use,
            // the old name is restored and an exception is thrown.
            if (_itemHash.ContainsKey(args.OldName))
            {
                if (_itemHash.ContainsKey(args.NewName) && _itemHash[args.NewName] != args.NamedObject)
                {
                    args.NamedObject.NameChanged -= nameChanged;
                    args.NamedObject.Name = args.OldName;
                    args.NamedObject.NameChanged += nameChanged;
                    throw new ArgumentException(string.Format(LocalizedStrings.ThisObjectIsAlreadyStored01, args.NewName, args.NamedObject.GetType().Name));
                }
                _itemHash.Remove(args.OldName);
                _itemHash.Add(args.NewName, args.NamedObject);
            }
        }

        /// <summary>
        /// Adds a named object to the collection.
        /// </summary>
        /// <param name="namedObject"></param>
        /// <remarks>This method is protected because we don't want to allow users to call it from the front-end. Only items
        /// can be added through the use of command history.</remarks>
        /// <exception cref="ArgumentException">Object with that name and type is already in the collection</exception>
        protected void Add(NamedObject namedObject)
        {
            // This check is by reference. A different object with the same name is rejected by the
            // dictionary Add below instead, after the name has already been normalised.
            if (_itemList.Contains(namedObject))
                throw new ArgumentException(string.Format(LocalizedStrings.ThisObjectIsAlreadyStored01, namedObject.Name, namedObject.GetType().Name));

            namedObject.Name = namedObject.Name.ToUpper();  // make all names uniform - upper

            // The item is inserted into the dictionary before the list, so a duplicate name throws
            // here before the object is added to the list.
            _itemHash.Add(namedObject.Name, namedObject);
            _itemList.Add(namedObject);
            namedObject.NameChanged += nameChanged;
            RaiseAdded(namedObject);
        }

        /// <summary>
        /// Remoev an object from the collection.
        /// </summary>
        /// <param name="objectName">The name of the object to remove.</param>
        /// <returns>The removed object.</returns>
        /// <remarks>This method is protected because we don't want to allow users to call it from the front-end. Only items
        /// can be removed through the use of command history.</remarks>
        protected NamedObject Remove(string objectName)
        {
            NamedObject namedObject = this[objectName];
            _itemList.Remove(namedObject);
            // The key is the object's current name, which stays in step with the dictionary
            // because OnNameChanged re-keys it on every rename.
            _itemHash.Remove(namedObject.Name);
            namedObject.NameChanged -= nameChanged;
            RaiseRemoved(namedObject);  // notify
            return namedObject;
        }

        /// <summary>
        /// Retrieves an object at the given index.
        /// </summary>
        /// <param name="index"></param>
        /// <returns>The object at the specified index.</returns>
        /// <exception cref="IndexOutOfRangeException">index is not inside the range of collection elements</exception>
        public NamedObject this[int index]
        {
            get
            {
                // Out-of-range indexes throw IndexOutOfRangeException with the collection type and
                // count, instead of the ArgumentOutOfRangeException the list would throw.
                if (_itemList.Count > index && index >= 0)
                    return _itemList[index];
                throw new IndexOutOfRangeException(string.Format(LocalizedStrings.Index1IsOutOfBounds02, this.GetType(), index, this.Count));
            }
        }

        /// <summary>
        /// Retrieves an item by name
        /// </summary>
        /// <param name="name"></param>
        /// <returns>The named object with that name.</returns>
        /// <exception cref="IndexOutOfRangeException">cannot find object with that name in the collection</exception>
        public NamedObject this[string name]
        {
            get
            {
                if (_itemHash.ContainsKey(name.ToUpper()))
                    return _itemHash[name.ToUpper()];
                NamedObject obj;
                try
                {
                    // CreateObject is called only to name the element type in the error message.
                    // The base class version throws, so a plain NamedObject is used as a fallback.
                    obj = CreateObject();
                }
                catch
                {
                    obj = new NamedObject(string.Empty);
                }
                throw new IndexOutOfRangeException(string.Format(LocalizedStrings.IsNotFound, obj.GetType().Name, name));
            }
        }

        void ReadNamedObject(XmlReader reader)
        {
            NamedObject obj = CreateObject();
            obj.ReadXml(reader);
            Add(obj);
        }

        protected internal virtual void ReadXml(XmlReader reader)
        {
            // Consecutive elements named after ElementType are read, so derived collections must
            // set ElementType to match the element names that WriteXml produces from each object's
            // runtime type.
            XmlHelper.ReadConsecutiveOneNameTags(reader, this.ElementType.Name, new XmlHelper.ReadXmlDelegate(ReadNamedObject));
        }

        protected internal virtual void WriteXml(XmlWriter writer)
        {
            foreach (NamedObject namedObject in this)
            {
                writer.WriteStartElement(namedObject.GetType().Name);
                namedObject.WriteXml(writer);
                writer.WriteEndElement();
            }
        }

        virtual protected NamedObject CreateObject()
        {
            // Derived collections must override this method for ReadXml to work.
            throw new NotImplementedException("You should override this method in derived classes");
        }
    }
}
