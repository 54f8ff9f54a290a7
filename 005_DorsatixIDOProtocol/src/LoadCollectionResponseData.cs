using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Text;
using System.Xml.Serialization;
using System.Data;

using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
    /// <summary>
    /// A ResponseData object is really a StringBuilder wrapped object that contains a Server response message (see
    /// OperationMessage.FromResponseData) and as its payload an instance of this class.  This is a response class that contains a list
    /// of Metadata information objects.  LoadCollectionResponseData objects are returned after a LoadCollection request or a Read request.
    /// </summary>
    [MGPreGenSerializerAttribute, XmlRoot("LoadCollection")]
    public class LoadCollectionResponseData : LoadCollectionDataBase
    {
        #region Item classes

        /// <summary>
        /// Gives name-based access to one row. It relies on the row's values being stored in the
        /// same order as the shared PropertyList.
        /// </summary>
        private class IDOItemWrapper : IIDOItem
        {
            private readonly PropertyList propertyList;
            private readonly IDOItem item;

            public IDOItemWrapper(IDOItem baseItem, PropertyList propertyList)
            {
                this.item = baseItem;
                this.propertyList = propertyList;
            }

            public IDOPropertyValue GetValue(string propertyName)
            {
                int result = propertyList.IndexOf(propertyName);

                if (result != -1)
                    return item.PropertyValues[result];

                // Unknown names return null here, while SetValue throws for them.
                return null;
            }


            public void SetValue(string propertyName, object value)
            {
                int propertyIndex = propertyList.IndexOf(propertyName);
                if (propertyIndex == -1)
                    throw new ArgumentOutOfRangeException(propertyName, string.Format(@"Property {0} not found in property list (LoadCollectionResponseData).", propertyName));

                item.PropertyValues[propertyIndex].SetValue(value);
            }


            public bool IsPropertyIncluded(string propertyName)
            {
                return propertyList.IndexOf(propertyName) != -1 ? true : false;
            }

            public TYPE GetItem<TYPE>()
                where TYPE : IDOItem
            {
                // Returns null when the wrapped item is not of the requested type.
                return this.item as TYPE;
            }
        }

        #endregion

        #region properties

        /// <summary>
        /// A collection of items that return from a LoadCollection operation.
        /// </summary>
        [XmlArray("Items"), XmlArrayItem("Item", typeof(IDOItem))]
        public List<IDOItem> Items = new List<IDOItem>();

        #endregion properties

        #region methods
        /// <summary>
        /// Construct an empty object.  Used by the de-serializer.
        /// </summary>
        public LoadCollectionResponseData()
        {
        }

        /// <summary>
        /// Copy constructor - create an object whose properties are initialized from another object
        /// of the same class.
        /// </summary>
        /// <param name="initFrom">Object to initialize properties from</param>
        public LoadCollectionResponseData(LoadCollectionDataBase initFrom)
            : this()
        {
            this.InitFrom(initFrom);
        }

        /// <summary>
        /// Add a new item
        /// </summary>
        /// <param name="values"></param>
        /// <returns></returns>
        public IIDOItem AddNewItem(object[] values = null)
        {
            IDOItem item = new IDOItem();

            // One value is stored per property in the list. Missing trailing values become
            // IDONull, and extra values are ignored. For example, with 3 properties and values {1,
            // 2}, the third value is IDONull.
            for (int index = 0; index < PropertyList.Count; index++)
            {
                if (values != null && index < values.Length)
                    item.PropertyValues.Add(values[index]);
                else
                    item.PropertyValues.Add(IDONull.Value);
            }

            // The new row is appended, and the wrapper returned below writes straight into it.
            Items.Add(item);

            return new IDOItemWrapper(item, this.PropertyList);
        }
        #endregion

        #region Accessor methods

        /// <summary>
        /// Get an IDOPropertyValue by its row number and the name of the property (drops down to row, property indexed accessor)
        /// </summary>
        /// <param name="row">row number</param>
        /// <param name="propertyName">Name of the property</param>
        /// <returns>IDOPropertyValue</returns>
        [XmlIgnore]
        public IDOPropertyValue this[int row, string propertyName]
        {
            get
            {
                int ndx = PropertyList.IndexOf(propertyName);

                if (ndx < 0)
                {
                    MGException.Throw(@"Property {0}.{1} not found in LoadCollection response.", IDOName, propertyName);
                }

                // The name is resolved to a column position, and the positional accessor does the
                // bounds checks.
                return this[row, ndx];      // invoke the other indexed accessor
            }
        }

        /// <summary>
        /// Get an IDOPropertyValue by its row and property number
        /// </summary>
        /// <param name="row">Row number</param>
        /// <param name="property">Property number</param>
        /// <returns>IDOPropertyValue</returns>
        [XmlIgnore]
        public IDOPropertyValue this[int row, int property]
        {
            get
            {
                IDOPropertyValue retval = null;

                // The row is checked before the property, so when both are bad, "row" is the one
                // reported.
                if (row >= 0 && row < this.Items.Count)
                {
                    if (property >= 0 && property < base.PropertyList.Count)
                    {
                        retval = this.Items[row].PropertyValues[property];
                    }
                    else
                    {
                        throw new ArgumentOutOfRangeException(@"property");
                    }
                }
                else
                {
                    throw new ArgumentOutOfRangeException(@"row");
                }

                return retval;
            }
        }

        /// <summary>
        /// Name of IDO this returned LoadCollection used to filter security, the request IDO name
        /// </summary>
        public string FilterIDO
        {
            get;
            set;
        }

        /// <summary>
        /// Flag to let us know if there are more Items to Fetch server altered
        /// </summary>
        public bool MoreItems
        {
            get;
            set;
        }
        #endregion Accessor methods

        #region Serialization methods

        /// <summary>
        /// De-serialize and return a LoadCollectionResponseData object from the given XML string.
        /// </summary>
        /// <param name="xml">XML representation of LoadCollectionResponseData</param>
        /// <returns>An instance of LoadCollectionResponseData</returns>
        public static LoadCollectionResponseData FromXml(string xml)
        {
            return XmlSerializableObject.FromXml(typeof(LoadCollectionResponseData), xml) as LoadCollectionResponseData;
        }

        /// <summary>
        /// De-serialize the payload of a ResponseData object.
        /// </summary>
        /// <param name="responseData">A ResponseData object</param>
        /// <returns>An instance of LoadCollectionResponseData from the payload of the given ResponseData object</returns>
        public static LoadCollectionResponseData FromResponseData(ResponseData responseData)
        {
            return FromXml(responseData.GetPayloadXml());
        }
        #endregion

        /// <summary>
        /// Find an item using the given property with its value
        /// </summary>
        /// <param name="property"></param>
        /// <param name="value"></param>
        /// <returns></returns>
        public IDOItem FindItem(string property, object value)
        {
            return FindItem(property, value, null);
        }

        /// <summary>
        /// Find an item using the given property with its value
        /// </summary>
        /// <param name="property"></param>
        /// <param name="value"></param>
        /// <returns></returns>
        public IDOItem FindItem(string property, object value, params object[] args)
        {
            Predicate<IDOItem> match = CreateIDOItemMatchPredicate(property, value, args);
            return Items.Find(match);
        }

        public IDOItem FindItem(string[] properties, object[] values)
        {
            return Items.Find(CreateIDOItemMatchPredicate(properties, values));
        }

        /// <summary>
        /// Create a predicate that finds an <see cref="IDOItem"/>
        /// </summary>
        /// <param name="property"></param>
        /// <param name="value"></param>
        /// <returns></returns>
        public Predicate<IDOItem> CreateIDOItemMatchPredicate(string property, object value)
        {
            return CreateIDOItemMatchPredicate(property, value, null);
        }

        public Predicate<IDOItem> CreateIDOItemMatchPredicate(string property, object value, params object[] args)
        {
            int propertyCount = 1;
            if (args != null)
            {
                // Extra arguments must come as name/value pairs. For example, ("B", 2, "C", 3)
                // adds two criteria, giving a propertyCount of 3.
                if (args.Length % 2 != 0)
                    throw new ArgumentException(@"Invalid number of arguments in call to LoadCollectionResponseData.FindItem", "args");

                propertyCount += args.Length / 2;
            }

            // parse the argumnets into individual property and object arrays
            string[] props = new string[propertyCount];
            object[] objs = new object[propertyCount];

            // set the first arguments, which is part of the method parameters.
            props[0] = property;
            objs[0] = value;

            // if there are additional parameters, set that into the additional arrays
            for (int i = 1; i < propertyCount; i++)
            {
                // Even positions in args hold property names, and odd positions hold the matching
                // values.
                props[i] = args[((i - 1) * 2)].ToString();
                objs[i] = args[((i - 1) * 2) + 1];
            }

            return CreateIDOItemMatchPredicate(props, objs);
        }

        public Predicate<IDOItem> CreateIDOItemMatchPredicate(string[] properties, object[] values)
        {
            IDOItemFinder finder = new IDOItemFinder(this.PropertyList, properties, values);
            return new Predicate<IDOItem>(finder.Match);
        }


        private class IDOItemFinder
        {
            private string[] internalValues;
            private int[] propertyIndexes;

            public IDOItemFinder(PropertyList propertyList, string[] properties, object[] values)
            {
                propertyIndexes = new int[properties.Length];
                internalValues = new string[properties.Length];

                for (int i = 0; i < properties.Length; i++)
                {
                    propertyIndexes[i] = propertyList.IndexOf(properties[i]);
                    // Each search value is converted once to its internal string form, so Match
                    // compares strings and not typed values.
                    internalValues[i] = MGType.ToInternal(values[i]);
                }
            }
            public bool Match(IDOItem item)
            {
                bool result = true;
                // Every criterion must match, and the loop stops at the first mismatch. With no
                // criteria, every item would match.
                for (int i = 0; result && i < propertyIndexes.Length; i++)
                {
                    if (propertyIndexes[i] < 0 || item.PropertyValues[propertyIndexes[i]].Value != internalValues[i])
                        result = false;
                }

                return result;
            }
        }

        public void Fill(DataTable dataTable)
        {
            // An unnamed table takes the IDO name. A table that already has a name keeps it.
            if (dataTable.TableName == string.Empty)
                dataTable.TableName = this.IDOName;

            foreach (IDOItem idoItem in this.Items)
            {
                DataRow dataRow = dataTable.NewRow();

                for (int iDX = 0; iDX < this.PropertyList.Count; iDX++)
                {
                    IDOPropertyValue loadedValue = idoItem.PropertyValues[iDX];
                    object dataValue = DBNull.Value;
                    if (!loadedValue.IsNull)
                    {
                        // The column type is looked up by position while the value is stored by
                        // name below. The table's columns must therefore be in PropertyList order
                        // and carry the same names.
                        Type type = dataTable.Columns[iDX].DataType;

                        // Text that cannot be parsed into the column's type aborts the fill. Rows
                        // added before this one stay in the table.
                        if (!TextUtil.ParseNormalizedString(loadedValue.Value, type, out dataValue))
                            throw new Exception(string.Format(@"LoadCollectionResponseData.Fill: unable to parse property value [{0}], type=[{1}].", loadedValue.Value, type.Name));

                    }
                    dataRow[this.PropertyList[iDX]] = dataValue;
                }

                dataTable.Rows.Add(dataRow);
                // Marks each row Unchanged, so the loaded data does not show up as pending
                // inserts.
                dataRow.AcceptChanges();
            }
        }

        /// <summary>
        /// Handle binary serialization/deserialization of this IBinarySerializable object.
        /// </summary>
        /// <param name="serializer">BinarySerializer instance</param>
        [SuppressMessage("Microsoft.Globalization", "CA1303:Do not pass literals as localized parameters", MessageId = "MGException.Throw(System.String,System.Object[])")]
        protected override void HandleBinarySerialization(BinarySerializer serializer)
        {
            // The base fields come first on both write and read, so the stream layout is base
            // data, item count, items, FilterIDO, MoreItems.
            base.HandleBinarySerialization(serializer);
            // Write and read order MUST be the same.
            int count;

            if (serializer.Serializing)
            {
                // A count prefix lets the reader know how many items follow.
                serializer.Write(this.Items.Count);
                for (count = 0; count < this.Items.Count; count++)
                {
                    serializer.WriteObject(this.Items[count]);
                }

				// Must stay after the items and in this order, to match the ReadString and
				// ReadBoolean calls below.
				serializer.Write(FilterIDO);
				serializer.Write(MoreItems);
            }
            else
            {
                int IDOcount = serializer.ReadInt32();

                // Preallocates for the announced count. Items already in the list stay, and the
                // new ones are appended after them.
                this.Items.Capacity = IDOcount;
                for (count = 0; count < IDOcount; count++)
                {
                    this.Items.Add(serializer.Deserialize<IDOItem>());
                }

                FilterIDO = serializer.ReadString();
                MoreItems = serializer.ReadBoolean();
            }
        }
    }
}
