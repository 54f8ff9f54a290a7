using System;
using System.Collections.Generic;
using System.Data;
using System.Xml;
using System.Xml.Serialization;
using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
	/// <summary>
	/// One row to insert, update or delete. On the wire:
	/// &lt;Item Action ItemNo UseKeys ID&gt;&lt;Properties&gt;&lt;Property Name Modified&gt;value...
	/// followed by nested &lt;UpdateCollection&gt; elements for child rows.
	/// </summary>
	[MGPreGenSerializer, XmlRoot("Item")]
	public class IDOUpdateItem : XmlSerializableObject, IUpdateItemSerialzationNotify
	{
		private int itemNumber;
		private bool hasItemNumber;
		private bool isRequest = true;
		private IDOUpdatePropertyList properties = new IDOUpdatePropertyList();
		private List<UpdateCollectionDataBase> nestedUpdates = new List<UpdateCollectionDataBase>();
		private XmlElement[] nestedElements;

		public IDOUpdateItem()
		{
			UseOptimisticLocking = true;
			ItemID = string.Empty;
		}

		/// <summary>
		/// Takes the action from the row's state and every column as a property; a deleted row
		/// gives its original values, and a column is modified when it differs from its original.
		/// </summary>
		public IDOUpdateItem(DataRow row) : this()
		{
			Action = row.RowState == DataRowState.Added ? UpdateAction.Insert
				: row.RowState == DataRowState.Deleted ? UpdateAction.Delete
				: row.RowState == DataRowState.Modified ? UpdateAction.Update : UpdateAction.None;
			DataRowVersion version = row.RowState == DataRowState.Deleted ? DataRowVersion.Original : DataRowVersion.Current;
			foreach (DataColumn column in row.Table.Columns)
			{
				object value = row[column, version];
				bool modified = row.RowState == DataRowState.Added ? !(value is DBNull)
					: row.RowState == DataRowState.Modified && !Equals(value, row[column, DataRowVersion.Original]);
				Properties.Add(column.ColumnName, MGType.ToInternal(value), modified);
			}
		}

		[XmlIgnore]
		public UpdateAction Action { get; set; }

		[XmlAttribute("Action")]
		public string XmlAction
		{
			get { return Action.ToString(); }
			set { Action = (UpdateAction)Enum.Parse(typeof(UpdateAction), value, true); }
		}

		[XmlAttribute("ID")]
		public string ItemID { get; set; }

		[XmlIgnore]
		public int ItemNumber
		{
			get { return itemNumber; }
			set { itemNumber = value; hasItemNumber = true; }
		}

		[XmlIgnore]
		public bool HasItemNumber { get { return hasItemNumber; } }

		[XmlAttribute("ItemNo")]
		public string XmlItemNumber
		{
			get { return hasItemNumber ? itemNumber.ToString(System.Globalization.CultureInfo.InvariantCulture) : null; }
			set { if (!string.IsNullOrEmpty(value)) ItemNumber = int.Parse(value, System.Globalization.CultureInfo.InvariantCulture); }
		}

		/// <summary>
		/// True: the server finds the record by its ID; false (UseKeys="Y"): by its key properties.
		/// </summary>
		[XmlIgnore]
		public bool UseOptimisticLocking { get; set; }

		[XmlAttribute("UseKeys")]
		public string XmlUseKeys
		{
			get { return UseOptimisticLocking ? "N" : "Y"; }
			set { UseOptimisticLocking = value != "Y"; }
		}

		[XmlArray("Properties"), XmlArrayItem("Property", typeof(IDOUpdateProperty))]
		public IDOUpdatePropertyList Properties
		{
			get { return properties; }
			set { properties = value ?? new IDOUpdatePropertyList(); }
		}

		/// <summary>
		/// Child collections' updates; read back as requests or responses as the item is.
		/// </summary>
		[XmlIgnore]
		public List<UpdateCollectionDataBase> NestedUpdates
		{
			get
			{
				if (nestedElements != null)
				{
					foreach (XmlElement element in nestedElements)
					{
						nestedUpdates.Add(isRequest ? (UpdateCollectionDataBase)UpdateCollectionRequestData.FromXml(element.OuterXml)
							: UpdateCollectionResponseData.FromXml(element.OuterXml));
					}
					nestedElements = null;
				}
				return nestedUpdates;
			}
		}

		[XmlAnyElement("UpdateCollection")]
		public XmlElement[] NestedUpdateElements
		{
			get
			{
				if (NestedUpdates.Count == 0)
					return null;
				return nestedUpdates.ConvertAll(u => { XmlDocument doc = new XmlDocument(); doc.LoadXml(u.ToXml()); return doc.DocumentElement; }).ToArray();
			}
			set { nestedUpdates.Clear(); nestedElements = value; }
		}

		public void AddNestedUpdate(UpdateCollectionDataBase update)
		{
			if (update != null)
				NestedUpdates.Add(update);
		}

		public IDOUpdateItem Clone()
		{
			IDOUpdateItem clone = (IDOUpdateItem)FromXml(typeof(IDOUpdateItem), ToXml());
			clone.isRequest = isRequest;
			return clone;
		}

		/// <summary>
		/// Writes the properties into the row's columns of the same name, parsed to each column's
		/// type; an empty value becomes DBNull.
		/// </summary>
		public void CopyTo(DataRow row)
		{
			foreach (IDOUpdateProperty property in Properties)
			{
				DataColumn column = row.Table.Columns[property.Name];
				if (column == null)
					continue;
				object value;
				if (column.DataType != typeof(string) && MGType.IsNull(property.Value) || !TextUtil.ParseNormalizedString(property.Value, column.DataType, out value))
					value = DBNull.Value;
				row[column] = value;
			}
		}

		void IUpdateItemSerialzationNotify.SetRequestFlag(bool request)
		{
			isRequest = request;
		}
	}

	public class IDOUpdatePropertyList : List<IDOUpdateProperty>
	{
		public void Add(string name, string value, bool modified)
		{
			Add(new IDOUpdateProperty { Name = name, Value = value, Modified = modified });
		}

		/// <summary>
		/// The property of that name, or null.
		/// </summary>
		public IDOUpdateProperty this[string name]
		{
			get { return Find(p => string.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase)); }
		}
	}

	public class IDOUpdateProperty
	{
		[XmlAttribute("Name")]
		public string Name { get; set; }

		[XmlText]
		public string Value { get; set; }

		[XmlIgnore]
		public bool Modified { get; set; }

		[XmlAttribute("Modified")]
		public string XmlModified
		{
			get { return Modified ? "Y" : "N"; }
			set { Modified = value == "Y"; }
		}
	}
}
