/*
 * Exception for a failed attachment operation. The parameterless constructor supplies a default
 * Italian message, the others pass a message and optional inner exception to BaseException, and
 * the protected one rebuilds the exception during deserialization.
 */
using System;

namespace valvivex.Pdf.Utils.Exceptions
{
    [Serializable]
    public class AddAttachmentFailureException : BaseException
    {
        public AddAttachmentFailureException()
            : this("Non è stato possibile allegare il documento.")
        {
        }

        public AddAttachmentFailureException(string message)
            : this(message, null)
        {
        }

        public AddAttachmentFailureException(string message, Exception ex)
            : base(message, ex)
        {
        }

      protected AddAttachmentFailureException(
          System.Runtime.Serialization.SerializationInfo info, 
          System.Runtime.Serialization.StreamingContext context) 
      : base(info, context)
      {
      }
    }
}
