/*
 * Carries invocation arguments as an IList of InvokeParameter backed by a private List. On the
 * wire each item is a Parameter element, while the serializer uses the class name InvokeParameter.
 * ToXml therefore rewrites tags after serializing, and FromXml rewrites them before deserializing.
 * Binary form writes a count followed by each parameter. Each parameter keeps its ByRef state as
 * the text "Y" or null.
 */
using System;
using System.IO;
using System.Xml;
using System.Xml.Serialization;
using System.Text.RegularExpressions;
using System.Collections;
using System.Collections.Generic;

using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
	[MGPreGenSerializer, XmlRoot("Parameters")]
	public class InvokeParameterList : XmlSerializableObject, IList<InvokeParameter>
	{
		#region variables

		private List<InvokeParameter> parameterList = new List<InvokeParameter>();
		
		#endregion variables

		#region constructor/destructor
		
		//the serializer needs a default constructor, even if it does nothing
		public InvokeParameterList()
		{
		}
		
		/// <summary>
		/// Deep copy: each parameter is cloned through its copy constructor, so editing the copy
		/// leaves the source untouched.
		/// </summary>
		public InvokeParameterList(InvokeParameterList copyFrom)
		{
			foreach(InvokeParameter p in copyFrom)
			{
				this.Add(new InvokeParameter(p));
			}
		}
		
		/// <summary>
		/// Traced example: &lt;InvokeParameter ByRef="Y"&gt;5&lt;/InvokeParameter&gt; becomes
		/// &lt;Parameter ByRef="Y"&gt;5&lt;/Parameter&gt;. The first pattern stops at the nearest
		/// "&gt;", so attributes are carried over unchanged through $2.
		/// </summary>
		public override string ToXml()
		{
			//Need to replace <InvokeParameter> tags with <Parameter> tags
			//<InvokeParameter anything>
			string xml = Regex.Replace(base.ToXml(), @"(<InvokeParameter)( ?.*?>)", "<Parameter$2");
			//</InvokeParameter>
			xml = Regex.Replace(xml, @"<\/InvokeParameter *>", "</Parameter>");
			//<InvokeParameter/>
			return Regex.Replace(xml, @"<InvokeParameter *\/>", "<Parameter />");
		}

		/// <summary>
		/// Called by the DataContractSerializer to write the XML for this serializable instance.
		/// </summary>
		/// <param name="stream">The <see cref="Stream"/> instance to write the XML to.</param>
		public override void ToXml(Stream stream)
		{
			// Disposing the StreamWriter also closes the caller's stream, so nothing more can be
			// written to it afterwards.
			using (StreamWriter writer = new StreamWriter(stream))
			{
				writer.Write(ToXml());
			}
		}

		/// <summary>
		/// The first pattern requires "&gt;" or whitespace right after "Parameter", which keeps the
		/// root &lt;Parameters&gt; from being renamed. For example, &lt;Parameter&gt; becomes
		/// &lt;InvokeParameter&gt;, but &lt;Parameters&gt; stays as it is.
		/// </summary>
		public static new InvokeParameterList FromXml(string xml)
		{
			//Need to replace <Parameter> tags with <InvokeParameter> tags
			//<Parameter anything>
			string xmlReplaced = Regex.Replace(xml, @"(<Parameter)((\s*>)|(\s+.*?>))", "<InvokeParameter$2");

			//</Parameter>
			xmlReplaced = Regex.Replace(xmlReplaced, @"<\/Parameter *>", "</InvokeParameter>");

			//<Parameter/>
			xmlReplaced = Regex.Replace(xmlReplaced, @"<Parameter *\/>", "<InvokeParameter />");

			return XmlSerializableObject.FromXml(typeof(InvokeParameterList), xmlReplaced) as InvokeParameterList;
		}
	
		#endregion constructor/destructor

		#region IList<InvokeParameter> Members

		public InvokeParameter this[int index]
		{
			get
			{
				return parameterList[index];
			}
			set
			{
				parameterList[index] = value;
			}
		}

		/// <summary>
		/// Wraps a raw value in a new parameter passed by value.
		/// </summary>
		public void Add(object paramValue)
		{
			this.Add(paramValue, false);
		}

		public void Add(object paramValue, bool byRef)
		{
			InvokeParameter parameter = new InvokeParameter(paramValue);
			parameter.ByRef = byRef;
			parameterList.Add(parameter);
		}

		public void Clear()
		{
			parameterList.Clear();
		}

		public int IndexOf(InvokeParameter item)
		{
			return parameterList.IndexOf(item);
		}

		public void Insert(int index, InvokeParameter item)
		{
			parameterList.Insert(index, item);
		}

		public void RemoveAt(int index)
		{
			parameterList.RemoveAt(index);
		}

		#endregion

		#region ICollection<InvokeParameter> Members

		public int Count
		{
			get
			{
				return parameterList.Count;
			}
		}

		public void Add(InvokeParameter item)
		{
			parameterList.Add(item);
		}

		public bool Contains(InvokeParameter item)
		{
			return parameterList.Contains(item);
		}

		public void CopyTo(InvokeParameter[] array, int arrayIndex)
		{
			parameterList.CopyTo(array, arrayIndex);
		}

		public bool IsReadOnly
		{
			get 
			{
				return ((ICollection<InvokeParameter>)parameterList).IsReadOnly;
			}
		}

		public bool Remove(InvokeParameter item)
		{
			return parameterList.Remove(item);
		}

		#endregion

		#region IEnumerable<InvokeParameter> Members

		public IEnumerator<InvokeParameter> GetEnumerator()
		{
			return parameterList.GetEnumerator();
		}

		#endregion

		#region IEnumerable Members

		System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
		{
			return parameterList.GetEnumerator();
		}

		#endregion

        /// <summary>
        /// Writes the count and then each parameter; reading must follow the same order. On read,
        /// the items are appended to whatever the list already holds.
        /// </summary>
        protected override void HandleBinarySerialization(BinarySerializer serializer)
        {
            base.HandleBinarySerialization(serializer);

            if (serializer.Serializing)
            {
                serializer.Write(this.Count);
                for (int i = 0; i < this.Count; i++)
                {
                    serializer.WriteObject(this[i]);
                }
            }
            else
            {
                int listSize = serializer.ReadInt32();
                for (int i = 0; i < listSize; i++)
                {
                    this.Add(serializer.Deserialize<InvokeParameter>());
                }
            }
        }
	}

	[MGPreGenSerializer, XmlRoot("Parameter")]
	public class InvokeParameter : IDOValueType
	{
		/// <summary>
		/// Holds "Y" or null when set through ByRef. Through XmlByRefFlag it can hold any text, and
		/// ByRef reports true only for exactly "Y".
		/// </summary>
		private String byRefFlag;
		public InvokeParameter()
		{
		}
		
		public InvokeParameter(object paramValue)
			: base(paramValue)
		{
		}
		
		/// <summary>
		/// Copies the value through its ToString form, then the ByRef flag.
		/// </summary>
		public InvokeParameter(InvokeParameter copyFrom)
		{
			SetValue(copyFrom.ToString());
			this.byRefFlag = copyFrom.byRefFlag;
		}

		/// <summary>
		/// XmlText puts the value in the element's text instead of in a child element.
		/// </summary>
		[XmlText]
		public string Value
		{
			get
			{
				return this.ToString();
			}
			set
			{
				SetValue(value);
			}
		}

		[XmlIgnore]
		public bool ByRef
		{
			get
			{
				return (byRefFlag == "Y");
			}
			set
			{
				// False stores null, and XmlSerializer omits a null attribute, so by-value
				// parameters carry no ByRef attribute.
				this.byRefFlag = (value == true) ? "Y" : null ;
			}
		}

		[XmlAttribute("ByRef")]
		public string XmlByRefFlag
		{
			get
			{
				return byRefFlag;
			}
			set
			{
				byRefFlag = value;
			}
		}

        /// <summary>
        /// The flag is written after the base data and read back in the same position.
        /// </summary>
        protected override void HandleBinarySerialization(BinarySerializer serializer)
        {
            base.HandleBinarySerialization(serializer);

            if (serializer.Serializing)
            {
                serializer.Write(this.byRefFlag);
            }
            else
            {
                this.byRefFlag = serializer.ReadString();
            }
        }
	}
}
