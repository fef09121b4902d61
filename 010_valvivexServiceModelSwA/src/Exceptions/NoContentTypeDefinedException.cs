/*
 * Exception for an attachment parameter declared without a content type. It offers a
 * default-message constructor, a message constructor and a serialization constructor.
 */
using System;
using System.Runtime.Serialization;

namespace valvivex.ServiceModel.SwA.Exceptions
{
    [Serializable]
    public class NoContentTypeDefinedException : Exception
    {
        /// <summary>
        /// Validate throws this when an AttachmentRef attribute has no ContentType.
        /// </summary>
        public NoContentTypeDefinedException()
            : this("No content type defined for attachment.")
        { }

        public NoContentTypeDefinedException(string message)
            : base(message)
        { }

        /// <summary>
        /// Used when the [Serializable] exception is deserialized; it restores the message from the
        /// serialization info.
        /// </summary>
        public NoContentTypeDefinedException(SerializationInfo info, StreamingContext context)
            : base(info, context)
        { }
    }
}
