using System;
using System.IO;

namespace Dorsatix.Core.Common
{
	/// <summary>
	/// An object that writes itself to, and reads itself from, a BinarySerializer.
	/// </summary>
	public interface IBinarySerializable
	{
		void OnBinaryConvert(BinarySerializer serializer);
	}

	/// <summary>
	/// Writes or reads values over a stream, in the order the objects call them. Strings and
	/// objects carry a presence flag, so null survives the round trip.
	/// </summary>
	public class BinarySerializer
	{
		private readonly BinaryWriter writer;
		private readonly BinaryReader reader;

		public BinarySerializer(Stream stream, bool serializing)
		{
			if (serializing)
				writer = new BinaryWriter(stream);
			else
				reader = new BinaryReader(stream);
		}

		public bool Serializing { get { return writer != null; } }

		public void Write(string value)
		{
			writer.Write(value != null);
			if (value != null)
				writer.Write(value);
		}

		public void Write(int value) { writer.Write(value); }

		public void Write(bool value) { writer.Write(value); }

		public void Write(ushort value) { writer.Write(value); }

		public void WriteObject(IBinarySerializable value)
		{
			writer.Write(value != null);
			if (value != null)
				value.OnBinaryConvert(this);
			writer.Flush();
		}

		public string ReadString() { return reader.ReadBoolean() ? reader.ReadString() : null; }

		public int ReadInt32() { return reader.ReadInt32(); }

		public bool ReadBoolean() { return reader.ReadBoolean(); }

		public ushort ReadUInt16() { return reader.ReadUInt16(); }

		public T Deserialize<T>() where T : IBinarySerializable, new()
		{
			if (!reader.ReadBoolean())
				return default(T);
			T value = new T();
			value.OnBinaryConvert(this);
			return value;
		}
	}
}
