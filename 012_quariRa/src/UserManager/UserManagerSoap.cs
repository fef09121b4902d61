using System;

namespace quariRa.UserManager
{
    /// <summary>
    /// UserManagerSoap
    /// </summary>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(Namespace = "http://www.melredex.net", ConfigurationName = "UserManager.UserManagerSoap")]
    public interface UserManagerSoap
    {
        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://www.melredex.net/Authenticate", ReplyAction = "*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults = true)]
        UserInfo Authenticate(string username, string password, string hash);


        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://www.melredex.net/ChangePassword", ReplyAction = "*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults = true)]
        string ChangePassword(string username, string oldPassword, string newPassword, string hash);

        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://www.melredex.net/RetrieveCredentials", ReplyAction = "*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults = true)]
        CredentialsInfo RetrieveCredentials(string email, string hash);

        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://www.melredex.net/GetInvoices", ReplyAction = "*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults = true)]
        System.Xml.XmlNode GetInvoices(string username, string hash);



        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://www.melredex.net/GetUserBySerial", ReplyAction = "*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults = true)]
        string GetUserBySerial(string serial);

        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://www.melredex.net/GetUserByIdCliente", ReplyAction = "*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults = true)]
        string GetUserByIdCliente(string idCliente);

        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://www.melredex.net/ChangeNewsletterStatus", ReplyAction = "*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults = true)]
        bool ChangeNewsletterStatus(string username, string psw, bool canc, string hash);

        /// <remarks/>
        [System.ServiceModel.OperationContractAttribute(Action = "http://www.melredex.net/GetAssetsByAuthenticate", ReplyAction = "*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults = true)]
        AssetCollection GetAssetsByAuthenticate(string username, string password, string hash);
    }
}
