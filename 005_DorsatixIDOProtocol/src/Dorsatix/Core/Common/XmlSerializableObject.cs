/*
 * Gives objects that travel as XML a shared way to serialize themselves with XmlSerializer.
 * Serializers are built once per type, kept in a locked static cache and used for both reading and
 * writing. Output is written for the runtime type, without an XML declaration or namespace
 * declarations. Attributes that match no member are kept in a per-instance list on read and
 * written back out. Binary conversion goes to a virtual hook that subclasses override.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Xml;
using System.Xml.Serialization;

namespace Dorsatix.Core.Common
{
	/// <summary>
	/// Marks a class whose XML serializer may be generated ahead of time. Nothing reads it.
	/// </summary>
	[AttributeUsage(AttributeTargets.Class, Inherited = false)]
	public class MGPreGenSerializerAttribute : Attribute
	{
	}

	/// <summary>
	/// Base of every object that travels as XML: XmlSerializer on the runtime type, serializers
	/// cached per type, no XML declaration and no namespace declarations in the output.
	/// </summary>
	public class XmlSerializableObject : IBinarySerializable
	{
		/// <summary>
		/// Building an XmlSerializer is costly, so one per type is kept; the lock lets threads
		/// share the cache.
		/// </summary>
		private static readonly Dictionary<Type, XmlSerializer> serializers = new Dictionary<Type, XmlSerializer>();
		private List<XmlAttribute> additionalAttributes = new List<XmlAttribute>();

		public static XmlSerializer GetClassSerializer(Type type)
		{
			lock (serializers)
			{
				XmlSerializer serializer;
				if (!serializers.TryGetValue(type, out serializer))
				{
					serializer = new XmlSerializer(type);
					serializers[type] = serializer;
				}
				return serializer;
			}
		}

		public static object FromXml(Type type, string xml)
		{
			using (StringReader reader = new StringReader(xml))
			{
				return GetClassSerializer(type).Deserialize(reader);
			}
		}

		public static object FromFile(Type type, string path)
		{
			using (FileStream stream = File.OpenRead(path))
			{
				return GetClassSerializer(type).Deserialize(stream);
			}
		}

		public virtual string ToXml()
		{
			return WriteXml(false);
		}

		public virtual void ToXml(Stream stream)
		{
			// UTF-8 without a byte-order mark, matching what IDOClient posts.
			byte[] bytes = new UTF8Encoding(false).GetBytes(ToXml());
			stream.Write(bytes, 0, bytes.Length);
		}

		public string ToFormattedXml()
		{
			return WriteXml(true);
		}

		private string WriteXml(bool indent)
		{
			XmlSerializerNamespaces ns = new XmlSerializerNamespaces();
			// Mapping the empty prefix to the empty namespace stops the serializer from adding its
			// xsi and xsd declarations.
			ns.Add(string.Empty, string.Empty);
			StringBuilder sb = new StringBuilder();
			XmlWriterSettings settings = new XmlWriterSettings { OmitXmlDeclaration = true, Indent = indent };
			using (XmlWriter writer = XmlWriter.Create(sb, settings))
			{
				// GetType gives the runtime type, so a subclass is written with its own members
				// and root.
				GetClassSerializer(GetType()).Serialize(writer, this, ns);
			}
			return sb.ToString();
		}

		[XmlAnyAttribute]
		public XmlAttribute[] AdditionalAttributes
		{
			// Returning null when there are none makes the serializer write no extra attributes.
			get { return additionalAttributes.Count == 0 ? null : additionalAttributes.ToArray(); }
			// The incoming array is copied into a new list, and null gives an empty list.
			set { additionalAttributes = new List<XmlAttribute>(value ?? new XmlAttribute[0]); }
		}

		[XmlIgnore]
		public IEnumerable<string> AdditionalAttributeNames
		{
			get { return additionalAttributes.ConvertAll(a => a.Name); }
		}

		public string GetAdditionalAttribute(string name)
		{
			XmlAttribute attr = additionalAttributes.Find(a => a.Name == name);
			// A missing attribute reads as "" rather than null.
			return attr == null ? string.Empty : attr.Value;
		}

		public void SetAdditionalAttribute(string name, string value)
		{
			// Any earlier attribute of that name is removed first, so each name appears once.
			additionalAttributes.RemoveAll(a => a.Name == name);
			XmlAttribute attr = new XmlDocument().CreateAttribute(name);
			attr.Value = value;
			additionalAttributes.Add(attr);
		}

		protected virtual void HandleBinarySerialization(BinarySerializer serializer)
		{
		}

		void IBinarySerializable.OnBinaryConvert(BinarySerializer serializer)
		{
			// The explicit interface member sends BinarySerializer calls to the virtual hook,
			// whose base version reads and writes nothing.
			HandleBinarySerialization(serializer);
		}
	}
}
