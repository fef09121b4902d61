/*
 * Operation attribute that turns on SwA attachment handling for client calls. When WCF validates
 * the description, Validate requires every parameter marked with AttachmentRefAttribute to be a
 * byte array and to name a content type. ApplyClientBehavior then adds a SwAMessageInspector for
 * the operation to the client runtime. Dispatch behavior and binding parameters are left
 * unchanged.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.ServiceModel.Channels;
using System.ServiceModel.Description;
using System.ServiceModel.Dispatcher;
using System.Reflection;
using valvivex.ServiceModel.SwA.Exceptions;

namespace valvivex.ServiceModel.SwA
{
    [AttributeUsage(AttributeTargets.Method)]
    public class SwAEncodingBehavior : Attribute, IOperationBehavior
    {
        public List<AttachmentInfo> Attachments { get; set; }

        public SwAEncodingBehavior()
        {
            Attachments = new List<AttachmentInfo>();
        }

        // Implementations of those methods can be used to modify or extend the service binding or client endpoint. 
        #region IOperationBehavior Members

        public void Validate(OperationDescription operationDescription)
        {
            var method = operationDescription.SyncMethod;
            // Pairs each parameter that carries AttachmentRefAttribute with its first such
            // attribute. The query is deferred, so it runs again for each Any check below.
            var parameters = from p in method.GetParameters()
                             where p.GetCustomAttributes(typeof(AttachmentRefAttribute), true).Count() > 0
                             select new { Parameter = p, Attribute = (AttachmentRefAttribute)p.GetCustomAttributes(typeof(AttachmentRefAttribute), true).First() };

            // Only byte arrays are allowed as attachment parameters.
            if (parameters.Any(a => a.Parameter.ParameterType != typeof(Byte[])))
            {
                // Raised when any marked parameter is not byte[]. An operation with no marked
                // parameters passes both checks.
                throw new NoAttachmentsFoundedException();
            }

            // ContentType field in AttachmentRef attribute is required.
            if (parameters.Any(a => string.IsNullOrEmpty(a.Attribute.ContentType)))
            {
                throw new NoContentTypeDefinedException();
            }
        }

        public void ApplyDispatchBehavior(OperationDescription operationDescription, DispatchOperation dispatchOperation)
        {
        }
        public void ApplyClientBehavior(OperationDescription operationDescription, ClientOperation clientOperation)
        {
            // The inspector is added to the parent ClientRuntime, so it sees the messages of every
            // operation on that client, not only this one.
            clientOperation.Parent.MessageInspectors.Add(new SwAMessageInspector(operationDescription));
        }

        public void AddBindingParameters(OperationDescription operationDescription, BindingParameterCollection bindingParameters)
        {
        }
        #endregion
    }
}
