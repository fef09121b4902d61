namespace valvivex.Integra.Connector.localgateway {
    using System.ServiceModel;
    using System.CodeDom.Compiler;
    using System.Diagnostics;
    using System.Runtime.InteropServices;
    using System.Xml.Serialization;
    using System.ServiceModel.Channels;
    
    
    /// <summary>
    /// The base client class.
    /// </summary>
    [GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")]
    [DebuggerStepThroughAttribute()]
    [ClassInterfaceAttribute(ClassInterfaceType.None)]
    internal class IntegraGatewayWCFClient : System.ServiceModel.DuplexClientBase<IIntegraGatewayWCF>, IIntegraGatewayWCF {
        
        /// <summary>
        /// Implements the constructor of the client class
        /// </summary>
        public IntegraGatewayWCFClient(System.ServiceModel.InstanceContext callbackInstance) : 
                base(callbackInstance) {
        }

        /// <summary>
        /// Implements the constructor of the client class
        /// </summary>
        public IntegraGatewayWCFClient(System.ServiceModel.InstanceContext callbackInstance, string endpointConfigurationName) : 
                base(callbackInstance, endpointConfigurationName) {
        }
        
        /// <summary>
        /// Implements the constructor of the client class
        /// </summary>
        public IntegraGatewayWCFClient(System.ServiceModel.InstanceContext callbackInstance, string endpointConfigurationName, string remoteAddress) : 
                base(callbackInstance, endpointConfigurationName, remoteAddress) {
        }
        
        /// <summary>
        /// Implements the constructor of the client class
        /// </summary>
        public IntegraGatewayWCFClient(System.ServiceModel.InstanceContext callbackInstance, string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(callbackInstance, endpointConfigurationName, remoteAddress) {
        }
        
        /// <summary>
        /// Implements the constructor of the client class
        /// </summary>
        public IntegraGatewayWCFClient(System.ServiceModel.InstanceContext callbackInstance, System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(callbackInstance, binding, remoteAddress) {
        }
        
        public void SendAction(System.ServiceModel.Channels.Message request) {
            base.Channel.SendAction(request);
        }
    }
}
