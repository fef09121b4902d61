namespace valvivex.ServiceModel.SwA
{
    /// <summary>
    /// One MIME attachment of a message; the SOAP body refers to it as href="cid:ContentId".
    /// </summary>
    public class AttachmentInfo
    {
        public string ContentId { get; set; }

        public string ContentType { get; set; }

        public byte[] Content { get; set; }
    }
}
