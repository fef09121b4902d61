/*
 * Pairs the SwA encoder with the standard HTTP transport. The encoder comes first so it sits above
 * the transport in the channel stack. Authentication starts as Anonymous.
 */
using System.Net;
using System.ServiceModel.Channels;

namespace valvivex.ServiceModel.SwA
{
    /// <summary>
    /// HTTP binding whose messages are SOAP 1.1 with MIME attachments (multipart/related).
    /// </summary>
    public class SwAHttpBinding : Binding
    {
        public AuthenticationSchemes AuthenticationScheme { get; set; }

        public SwAHttpBinding()
        {
            AuthenticationScheme = AuthenticationSchemes.Anonymous;
        }

        public override string Scheme
        {
            get { return "http"; }
        }

        public override BindingElementCollection CreateBindingElements()
        {
            var transport = new HttpTransportBindingElement();
            // With None, the transport keeps its own default scheme instead of being set to None.
            if (AuthenticationScheme != AuthenticationSchemes.None)
                transport.AuthenticationScheme = AuthenticationScheme;
            return new BindingElementCollection { new SwAMessageEncodingBindingElement(), transport };
        }
    }
}
