using System.Diagnostics.CodeAnalysis;
using System.Xml;
using System.Xml.Serialization;

using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
    /// <summary>
    /// A ResponseData object is really a StringBuilder wrapped object that contains a Server response message (see
    /// OperationMessage.FromResponseData) and as its payload an instance of this class.  This is a response class that contains the result
    /// of an InvokeMethod.
    /// </summary>
    [MGPreGenSerializerAttribute, XmlRoot("ResponseData")]
    public class InvokeResponseData : InvokeDataBase
	{
        /// <summary>
        /// Construct an empty object.  Used by the de-serializer.
        /// </summary>
        public InvokeResponseData()
            : base()
        {
        }

        public InvokeResponseData(InvokeDataBase fromData)
            : this()
        {
            // copy the base data
            InitFrom(fromData);

            // if the actual type of the object is InvokeResponseData, then also copy the
            // response values
            if (fromData is InvokeResponseData)
            {
                // Only a source that is itself an InvokeResponseData supplies a return value.
                // Otherwise the value stays null.
                this.returnValue = (fromData as InvokeResponseData).returnValue;
            }
        }

        #region Serialization methods

        /// <summary>
        /// De-serialize and return a InvokeResponseData object from the given XML string.
        /// </summary>
        /// <param name="xml">XML representation of InvokeResponseData</param>
        /// <returns>An instance of InvokeResponseData</returns>
		public static InvokeResponseData FromXml(string xml)
		{
			return XmlSerializableObject.FromXml(typeof(InvokeResponseData), xml) as InvokeResponseData;
		}

		/// <summary>
		/// De-serialize the payload of a ResponseData object.
		/// </summary>
		/// <param name="responseData">A ResponseData object</param>
		/// <returns>An instance of InvokeResponseData from the payload of the given ResponseData object</returns>
		public static InvokeResponseData FromResponseData(ResponseData responseData)
		{
			// This reads the full ToXml output, whose root must be ResponseData like this class.
			return FromXml(responseData.ToXml());
		}

		#endregion

        private string returnValue;

		/// <summary>
        /// (out) - Return value from the invoke
		/// </summary>
		[XmlElement("ReturnValue")]
		public string ReturnValue
		{
			get
			{
                return this.returnValue;
			}
			set
			{
                this.returnValue = value;
			}
		}

        /// <summary>
        /// This method converts the return value to a specified type using the MGType class.  This helps callers
        /// send and receive MGType enum values without having to do anything other than calling generic methods
        /// on the response data object.
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <returns></returns>
        public T GetReturnValue<T>()
            where T : struct
        {
            // The internal string form is converted to the value type T through MGType.
            return MGType.FromInternal<T>(this.returnValue);
        }

        /// <summary>
        /// Determine if the invoke's return value can be parsed as an integer.
        /// </summary>
        /// <returns></returns>
        public bool HasIntegerReturnValue()
        {
            int unused;

            return HasIntegerReturnValue(out unused);
        }

        public bool HasIntegerReturnValue(out int val)
        {
            bool isError = true;
            val = 0;

            object value;

            // Returns true when ReturnValue parses as an Int32 and passes out the parsed value.
            // Otherwise it returns false and the value is 0.
            if (TextUtil.ParseNormalizedString(this.ReturnValue, typeof(int), out value))
            {
                val = (int)value;
            }
            else
            {
                isError = false;
            }

            return isError;
        }

        /// <summary>
        /// Determine (for non-string typed invokes) if the invoke's return value is an error code.  Error codes
        /// 0-4 are returned by string-typed IDO methods (e.g. OK)
        /// </summary>
        /// <returns></returns>
        [SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes")]
        public bool IsReturnValueStdError()
        {
            bool isError = false;

            int err;

            // Only integer return values of 5 or more count as errors. Values 0 to 4 and
            // non-integer returns give false.
            if (HasIntegerReturnValue(out err))
                isError = (err >= 5);

            return isError;
        }
	}
}
