/*
 * Holds the attachment message-property key and a static, settable MIME content ID; a change to
 * the ID affects every later reader.
 */
namespace valvivex.ServiceModel.SwA
{
    public static class SwAEncoderConstants
    {
        public const string AttachmentProperty = "swa_encoder_soap_attachment";

        static string mimeContentId = "8B6D805A-9812-46d1-8E8F-902223A466A7";

        public static string MimeContentId
        {
            get
            {
                return mimeContentId;
            }
            set
            {
                mimeContentId = value;
            }
        }
    }
}
