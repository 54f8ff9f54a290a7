/*
 * Keeps a protocol value as one normalized string, with the string form of IDONull.Value marking
 * null. SetValue stores strings as given and formats other objects with
 * TextUtil.FormatNormalizedString. The GetValue overloads parse the string back through
 * TextUtil.ParseNormalizedString and differ only on null: one throws, two return a supplied
 * fallback, one returns IDONull.Value, and GetNullableValue returns an empty Nullable. Binary
 * serialization writes and reads only that string.
 */
using System;
using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
	/// <summary>
	/// Null value.
	/// </summary>
	public static class IDONull
	{
		public static object Value { get { return MGType.Null; }}
		public static bool IsNull(object val)
		{
			return MGType.IsNull(val);
		}

		public static bool IsNull<T>(Nullable<T> val) where T : struct
		{
			return !val.HasValue;
		}
	}

	/// <summary>
	/// Internal value type in the protocol.
	/// </summary>
	[MGPreGenSerializer]
	public class IDOValueType : XmlSerializableObject
	{
		private static readonly string DEFAULT_VALUE = IDONull.Value.ToString();
		string stringValue = DEFAULT_VALUE;

		/// <summary>
		/// Constructor.
		/// </summary>
		public IDOValueType()
		{
		}

		/// <summary>
		/// Constructor.
		/// </summary>
		public IDOValueType(object val)
		{
			SetValue(val);
		}

		/// <summary>
		/// Constructor.
		/// </summary>
		public IDOValueType(IDOValueType copyFrom)
		{
			// The string is the whole state, so copying it duplicates the value.
			this.stringValue = copyFrom.stringValue;
		}

		public Nullable<T> GetNullableValue<T>() where T : struct
		{
			Nullable<T> retVal = default(Nullable<T>);

			if(!IsNull)
			{
				T val = (T)GetValue(typeof(T));
				retVal = new Nullable<T>(val);
			}

			return retVal;
		}

		public T GetValue<T>()
		{
			if (IsNull)
				throw new NullReferenceException("IDOValueType.GetValue<T> called for null value.");

			return (T)GetValue(typeof(T));
		}

		public T GetValue<T>(T ifNullValue) where T : struct
		{
			T result = ifNullValue;
			if(!IsNull)
				result =(T)GetValue(typeof(T));
			return result;
		}

		public string GetValue(string ifNullValue)
		{
			if(!IsNull)
				return GetValue(typeof(string)).ToString();

			return ifNullValue;
		}

		public object GetValue(Type valueType)
		{
			object val = IDONull.Value;
			if (!IsNull)
			{
				if (valueType == typeof(string))
				{
					// Strings come back unparsed. Any other type must parse from the stored text,
					// or a plain Exception naming the text and the type is thrown.
					val = stringValue;
				}
				else if (!TextUtil.ParseNormalizedString(stringValue, valueType, out val))
				{
					string msg = String.Format("IDOValueType.GetValue: failed to parse normalized string [{0}], Type = {1}", 
						stringValue, valueType.Name);
					throw new Exception(msg);
				}
			}

			return val;
		}


		public void SetValue(object val)
		{
			if (val == null)
			{
				// Null is stored as the same marker text the field starts with, so a nulled value
				// looks exactly like a freshly constructed one.
				stringValue = IDONull.Value.ToString();
			}
			else if (val.GetType() == typeof(string))
			{
				stringValue = val.ToString();
			}
			else
			{
				stringValue = TextUtil.FormatNormalizedString(val);
			}
		}


		public bool IsNull
		{
			get { return IDONull.IsNull(stringValue); }
		}

		/// <summary>
		/// Returns the string representation of the object.
		/// </summary>
		public override string ToString()
		{
			return stringValue;
		}

		protected override void HandleBinarySerialization(BinarySerializer serializer)
		{
			base.HandleBinarySerialization(serializer);

			// Only the string follows the base class data, so reading must mirror this order.
			if (serializer.Serializing)
			{
				serializer.Write(stringValue);
			}
			else
			{
				stringValue = serializer.ReadString();
			}
		}
	}
}
