/*
 * Common base that Throw.Create requires of its type argument. Apart from the parameterless
 * constructor, every constructor is protected, so only subclasses can set a message or inner
 * exception.
 */
using System;

namespace valvivex.Pdf.Utils.Exceptions
{
	[Serializable]
    public class BaseException : Exception
	{
		public BaseException() { }

		protected BaseException(string message)
			: base(message) { }

		/// <summary>
		/// Takes its message from ex, so ex must not be null.
		/// </summary>
		protected BaseException(Exception ex)
			: base(ex.Message, ex) { }

		protected BaseException(string message, Exception inner)
			: base(message, inner) { }

      protected BaseException(
          System.Runtime.Serialization.SerializationInfo info, 
          System.Runtime.Serialization.StreamingContext context) 
      : base(info, context)
      {
      }
	}
}
