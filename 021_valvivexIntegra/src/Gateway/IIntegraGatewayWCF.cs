using System.ServiceModel;
using System.ServiceModel.Channels;

namespace valvivex.Integra.Gateway
{
    /// <summary>
    /// Contratto del gateway locale (lato servizio), lo stesso del connettore: un'unica operazione
    /// one-way che riceve ogni messaggio; le risposte tornano sul canale di callback.
    /// </summary>
    [ServiceContract(CallbackContract = typeof(IIntegraGatewayWCFCallback), SessionMode = SessionMode.Allowed)]
    public interface IIntegraGatewayWCF
    {
        [OperationContract(IsOneWay = true, Action = "*")]
        void SendAction(Message request);
    }

    public interface IIntegraGatewayWCFCallback
    {
        [OperationContract(IsOneWay = true, Action = "onsendactionreply")]
        void OnSendAction(Message response);

        [OperationContract(IsOneWay = true, Action = "onsendandwaitactionreply")]
        void OnSendActionAndWait(Message response);
    }
}
