/*
 * Trace source for the channel's diagnostics whose list of supported configuration attributes
 * includes propagateActivity and logKnownPii, so those attributes are accepted on its source
 * element in configuration.
 */
using System.Diagnostics;

namespace valvivex.ServiceModel.Channels.VirtualChannel.Diagnostics
{
    internal class VirtualChannelTraceSource : TraceSource
    {
        internal VirtualChannelTraceSource(string name, SourceLevels defaultLevel) : base(name, defaultLevel) { }
        
        protected override string[] GetSupportedAttributes()
        {
            var attributes = base.GetSupportedAttributes();
            if (attributes == null)
            {
                // When the base class reports no attributes, the list holds just these two names.
                return new[] { "propagateActivity", "logKnownPii" };
            }
            var result = new string[attributes.Length + 2];
            System.Array.Copy(attributes, result, attributes.Length);
            result[attributes.Length - 1] = "propagateActivity";
            result[attributes.Length] = "logKnownPii";
            return result;
        }
    }
}
