/*
 * Exception thrown when a parameter marked as an attachment is not a byte array. The parameterless
 * constructor supplies a fixed message, and the serialization constructor rebuilds instances from
 * serialized data.
 */
using System;
using System.Runtime.Serialization;

namespace valvivex.ServiceModel.SwA.Exceptions
{
    [Serializable]
    public class NoAttachmentsFoundedException : Exception
    {
        public NoAttachmentsFoundedException()
            : this("No attachments founded in code.")
        { }

        public NoAttachmentsFoundedException(string message)
            : base(message)
        { }

        public NoAttachmentsFoundedException(string message, Exception innerException)
            : base(message, innerException)
        { }

        public NoAttachmentsFoundedException(SerializationInfo info, StreamingContext context)
            : base(info, context)
        { }
    }
}
