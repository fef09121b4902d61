using System;

namespace valvivex.ServiceModel.SwA
{
    /// <summary>
    /// Marks a byte[] parameter of an operation that travels as a MIME attachment.
    /// </summary>
    [AttributeUsage(AttributeTargets.Parameter)]
    public class AttachmentRefAttribute : Attribute
    {
        public string ContentType { get; set; }
    }
}
