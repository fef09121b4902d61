/*
 * WCF client in which each operation forwards its arguments unchanged to the UserManagerSoap
 * channel created by ClientBase. The binding and address come from the caller. The data classes
 * are XmlSerializer types in one XML namespace. Their Order values fix the sequence of child
 * elements inside each type.
 */
using System;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.Xml.Serialization;

namespace quariRa.UserManager
{
    // Proxy client del servizio UserManager (http://www.melredex.net) e tipi di dato
    // scambiati: solo i membri che il plug-in usa.

    [XmlType(Namespace = "http://www.melredex.net")]
    public class AssetCollection
    {
        /// <summary>
        /// XmlSerializer requires that once one member of a type has an Order, every serialized
        /// member of that type has one.
        /// </summary>
        [XmlElement(Order = 0)]
        public Cliente Cliente { get; set; }

        /// <summary>
        /// XmlArray serializes Assets as a wrapper element holding one element per asset.
        /// </summary>
        [XmlArray(Order = 1)]
        public Asset[] Assets { get; set; }
    }

    [XmlType(Namespace = "http://www.melredex.net")]
    public class Cliente
    {
        [XmlElement(Order = 0)]
        public bool IsAuthenticated { get; set; }

        [XmlElement(Order = 1)]
        public string CodMedBASIC { get; set; }

        [XmlElement(Order = 2)]
        public string TipoCliente { get; set; }

        [XmlElement(Order = 3)]
        public string Regione { get; set; }

        [XmlElement(Order = 4)]
        public string BetaW { get; set; }
    }

    [XmlType(Namespace = "http://www.melredex.net")]
    public class Asset
    {
        [XmlElement(Order = 0)]
        public string SerialNumber { get; set; }

        [XmlElement(Order = 1)]
        public string ProductCode { get; set; }

        [XmlElement(Order = 2)]
        public string Description { get; set; }

        /// <summary>
        /// IsNullable on a nullable DateTime lets an element marked xsi:nil read back as null.
        /// </summary>
        [XmlElement(IsNullable = true, Order = 3)]
        public DateTime? ExpiringAssetDate { get; set; }

        [XmlElement(IsNullable = true, Order = 4)]
        public DateTime? ExpiringServiceDate { get; set; }

        [XmlElement(IsNullable = true, Order = 5)]
        public DateTime? RevocationDate { get; set; }
    }

    /// <summary>
    /// UserInfo and CredentialsInfo have no members, so all content returned by Authenticate or
    /// RetrieveCredentials is dropped on deserialization. A caller learns only whether an object
    /// came back.
    /// </summary>
    [XmlType(Namespace = "http://www.melredex.net")]
    public class UserInfo
    {
    }

    [XmlType(Namespace = "http://www.melredex.net")]
    public class CredentialsInfo
    {
    }

    /// <summary>
    /// Calls go through ClientBase's Channel, which opens automatically on first use. Closing the
    /// client is left to the caller.
    /// </summary>
    public class UserManagerSoapClient : ClientBase<UserManagerSoap>, UserManagerSoap
    {
        public UserManagerSoapClient(Binding binding, EndpointAddress remoteAddress) : base(binding, remoteAddress)
        {
        }

        public UserInfo Authenticate(string username, string password, string hash)
        {
            return base.Channel.Authenticate(username, password, hash);
        }

        public string ChangePassword(string username, string oldPassword, string newPassword, string hash)
        {
            return base.Channel.ChangePassword(username, oldPassword, newPassword, hash);
        }

        public CredentialsInfo RetrieveCredentials(string email, string hash)
        {
            return base.Channel.RetrieveCredentials(email, hash);
        }

        /// <summary>
        /// Returns the raw XML node; the caller parses the invoice data itself.
        /// </summary>
        public System.Xml.XmlNode GetInvoices(string username, string hash)
        {
            return base.Channel.GetInvoices(username, hash);
        }

        public string GetUserBySerial(string serial)
        {
            return base.Channel.GetUserBySerial(serial);
        }

        public string GetUserByIdCliente(string idCliente)
        {
            return base.Channel.GetUserByIdCliente(idCliente);
        }

        public bool ChangeNewsletterStatus(string username, string psw, bool canc, string hash)
        {
            return base.Channel.ChangeNewsletterStatus(username, psw, canc, hash);
        }

        public AssetCollection GetAssetsByAuthenticate(string username, string password, string hash)
        {
            return base.Channel.GetAssetsByAuthenticate(username, password, hash);
        }
    }
}
