namespace valvivex.Integra.Connector.localgateway {
    using System.ServiceModel;
    using System.ServiceModel.Channels;

    /// <summary>
    /// Contratto del gateway dell'host: un'unica operazione one-way che accetta ogni azione.
    /// Le risposte tornano sul contratto di callback.
    /// </summary>
    [ServiceContract(CallbackContract = typeof(IIntegraGatewayWCFCallback), SessionMode = SessionMode.Allowed)]
    public interface IIntegraGatewayWCF {

        [OperationContract(IsOneWay = true, Action = "*")]
        void SendAction(Message request);
    }

    public interface IIntegraGatewayWCFCallback {

        [OperationContract(IsOneWay = true, Action = "onsendactionreply")]
        void OnSendAction(Message response);

        [OperationContract(IsOneWay = true, Action = "onsendandwaitactionreply")]
        void OnSendActionAndWait(Message response);

        [OperationContract(IsOneWay = true, Action = "*")]
        void OnUnhandledSendActionAndWait(Message response);
    }

    public interface IIntegraGatewayWCFChannel : IIntegraGatewayWCF, IClientChannel {
    }
}
