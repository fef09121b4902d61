/*
 * Exception raised when signing fails. The parameterless constructor supplies a default Italian
 * message, the others pass a message and optional inner exception to BaseException, and the
 * protected one serves deserialization.
 */
using System;

namespace valvivex.Pdf.Utils.Exceptions
{
	[Serializable]
	public class SignatureFailureException : BaseException
	{
		public SignatureFailureException()
			: this("Non è stato possibile firmare il documento.")
		{
		}

		public SignatureFailureException(string message)
			: this(message, null)
		{
		}

		public SignatureFailureException(string message, Exception ex)
			: base(message, ex)
		{
		}

      protected SignatureFailureException(
          System.Runtime.Serialization.SerializationInfo info, 
          System.Runtime.Serialization.StreamingContext context) 
      : base(info, context)
      {
      }
	}
}
