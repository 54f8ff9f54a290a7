/*
 * Holds a parent/child property name pair, serialized as Parent and Child attributes. Helpers
 * build an array from a flat list of names or copy an array into new pairs, and the two-argument
 * constructor trims both names.
 */
using System.Xml.Serialization;

using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
	[MGPreGenSerializer]
	public class PropertyPair
	{
		[XmlAttribute("Parent")]
		public string ParentProperty;
		[XmlAttribute("Child")]
		public string ChildProperty;

		public PropertyPair()
		{
			ParentProperty = string.Empty;
			ChildProperty = string.Empty;
		}

		public PropertyPair(string parentProperty, string childProperty)
		{
			ParentProperty = parentProperty.Trim();
			ChildProperty = childProperty.Trim();
		}

		public static PropertyPair[] CreateArray(string parentProperty, string childProperty, params string[] additionalPairs)
		{
			// Extra names are taken two at a time, and an odd count drops the last one; for
			// example, three extras give two pairs in all.
			PropertyPair[] result = new PropertyPair[1 + (additionalPairs == null ? 0 : additionalPairs.Length / 2)];

			result[0] = new PropertyPair(parentProperty, childProperty);
			for (int i = 0; i < result.Length - 1; i++)
				result[i + 1] = new PropertyPair(additionalPairs[i * 2], additionalPairs[1 + (i * 2)]);

			return result;
		}

		public static PropertyPair[] CopyArray(PropertyPair[] copyFrom)
		{
			PropertyPair[] result = null;

			if (copyFrom != null)
			{
				result = new PropertyPair[copyFrom.Length];
				for (int i = 0; i < copyFrom.Length; i++)
					result[i] = new PropertyPair(copyFrom[i].ParentProperty, copyFrom[i].ChildProperty);
			}

			return result;
		}
	}
}
