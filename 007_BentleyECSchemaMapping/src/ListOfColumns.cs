using System;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;
using System.Collections.Generic;
using Bentley.EC.DBStructure;

namespace Bentley.EC.SchemaMapping 
{
	/// <summary>
	/// Serializable list of <see cref="TableColumn" />s
	/// </summary>
	[CLSCompliant(false)]
	public class ListOfColumns : List<TableColumn>, IXmlSerializable 
	{ 	
		#region Constructors

		/// <summary>
		/// Constructs ListOfColumns.
		/// </summary>
		public ListOfColumns() : base() {}

		/// <summary>
		/// Constructs ListOfColumns.
		/// </summary>
		/// <param name="capacity">
		/// The number of elements that the new list can initially store.
		/// </param>
		public ListOfColumns(int capacity) : base(capacity) {}

		/// <summary>
		/// Constructs ListOfColumns.
		/// </summary>
		/// <param name="collection">
		/// The IEnumerable whose elements are copied to the newly constructed list.
		/// </param>
		public ListOfColumns(IEnumerable<TableColumn> collection) : base(collection) {}

		#endregion

		#region Properties

		/// <summary>
		/// Returns true if the list has no columns or any of its columns is empty.
		/// </summary>
		public bool Empty
		{ 
			get 
			{
				// Any single empty column makes the whole list count as empty, not only a list
				// with no columns.
				foreach (TableColumn tableColumn in this)
					if (tableColumn.Empty)
						return true;
				return Count == 0;
			}
		}

		/// <summary>
		/// Returns this_tableColumn1; this_tableColumn2; etc.
		/// </summary>
		public string FullName
		{ 
			get 
			{
				return ToString();
			}
		}

		#endregion

		#region Methods

		public override string ToString()
		{
			// Every column is followed by "; ", so two columns A and B give "A; B; " and an empty
			// list gives "".
			string fullName = "";
			foreach (TableColumn tableColumn in this)
			{
				fullName += tableColumn + "; ";
			}

			return fullName;
		}

		/// <summary>
		/// Removes all elements from the IList, then adds a single empty
		/// <see cref="TableColumn" /> to the IList.
		/// </summary>
		public virtual void Reset()
		{
			// Reset leaves exactly one empty column, so Empty stays true afterwards.
			base.Clear();
			Add(new TableColumn());
		}
 
		/// <summary>
		/// adds collection elements to current list
		/// </summary>
		/// <param name="collection">
		/// The IEnumerable whose elements are newly added to this list.
		/// </param>
		public void Add(IEnumerable<TableColumn> collection)
		{
			AddRange(collection);
		}
 
		/// <summary>
		/// Replaces the contents of this list with copies of the collection's elements.
		/// </summary>
		/// <param name="collection">
		///	The IEnumerable whose elements are copied into this list.
		/// </param>
		public void Fill(IEnumerable<TableColumn> collection)
		{
			// Copies each column, so later edits to the source columns do not reach this list.
			Clear();
			foreach (TableColumn tableColumn in collection)
				Add(new TableColumn(tableColumn));
		}
 
		/// <summary>
		/// Returns true if any element of the collection belongs to this list.
		/// </summary>
		/// <param name="collection">
		///	The IEnumerable to check whether some element belongs to this list.
		/// </param>
		public bool Contains(IEnumerable<TableColumn> collection)
		{				
			// True as soon as one element matches; an empty collection gives false.
			foreach (TableColumn tableColumn in collection)
				if (Contains(tableColumn))
					return true;
			return false;
		}

		#endregion

		#region IXmlSerializable Members

		#region Public Methods
		/*  --  IXmlSerializable interface method	--	*/

		
		/// <summary>
		/// Return <see cref="XmlSchema" /> that describes the XML representation
		/// of the object.
		/// </summary>
		public virtual XmlSchema GetSchema()
		{ 
			// IXmlSerializable requires this member; null means no schema is supplied.
			return null; 
		}


		/// <summary>
		/// Reads one or more columns
		/// </summary>
		public virtual void ReadXml(XmlReader reader)
		{
			// Reading replaces the current contents rather than appending.
			Clear();
			XmlHelper.ReadConsecutiveOneNameTags(reader,_csColumn,new XmlHelper.ReadXmlDelegate(ReadOneColumn));
		}

		private void ReadOneColumn(XmlReader reader)
		{
			Add(new TableColumn (XmlHelper.GetAttribute(reader,_csName,true)));
		}

		/// <summary>
		/// Writes one or more <see cref="TableColumn" />s to the file
		/// </summary>
		public virtual void WriteXml(XmlWriter writer)
		{
			// Writes only Column elements; the caller owns the enclosing element.
			foreach (TableColumn tableColumn in this)
			{
				writer.WriteStartElement(_csColumn); 
				writer.WriteAttributeString(_csName, tableColumn.FullName); 
				writer.WriteEndElement();
			}
		}

		#endregion

		#region Private Fields


		private const string _csName = "name";
		private const string _csColumn = "Column";
		
		#endregion

		#endregion
	}
}
