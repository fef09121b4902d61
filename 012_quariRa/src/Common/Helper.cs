/*
 * Authenticates a user against the user-manager SOAP service. The password is shifted character by
 * character and hashed together with the user name and a fixed suffix, then all three are sent to
 * GetAssetsByAuthenticate. Any failure yields null.
 */
using System;
using System.Text;
using System.Net;
using System.ServiceModel;
using quariRa.UserManager;
using System.Security.Cryptography;

namespace quariRa.Common
{
    internal static class Helper
    {
        /// <summary>
        /// 2097152 bytes is 2 MiB, used as the binding's buffer and received-message limits.
        /// </summary>
        const int MAX_BUFFER_SIZE = 2097152;
        public static string HDACrypto(string value)
        {

            // Each character of value is raised by the digit at the same position here, so value
            // can be no longer than this string or Substring throws.
            string s = "23123123123123123123123123123123123123123123";

            int i2;
            int l1 = value.Length;
            char c1;

            string mRet = "";

            for (i2 = 0; i2 < l1; i2++)
            {
                c1 = (char)((byte)(value.Substring(i2, 1)[0]) + int.Parse(s.Substring(i2, 1)));

                mRet += c1.ToString();
            }
            return mRet;
        }

        #region "SHA-1"

        // funzione da utilizzare in C# per poter calcolare (e poi confrontare)
        // l'hash
        public static string CreateHash(string message)
        {
            // The fixed suffix is part of the hashed text, so a matching hash needs the same
            // suffix.
            message = message + "YOUR_HASH_SECRET";
            byte[] messageBytes = System.Text.Encoding.UTF8.GetBytes(message);
            return ByteArrayToString(new SHA1CryptoServiceProvider().ComputeHash(messageBytes));
        }

        //
        // funzione non richiesta per il calcola dell'hash,
        // ma utile per convertire il relativo risultato
        // dal tipo byte[] al tipo string
        //
        private static string ByteArrayToString(byte[] arrInput)
        {
            StringBuilder oSb = new StringBuilder(arrInput.Length);
            for (int i = 0; i < arrInput.Length; i++)
            {
                // Two uppercase hex digits per byte, so a 20-byte SHA-1 digest becomes 40
                // characters.
                oSb.Append(arrInput[i].ToString("X2"));
            }

            return oSb.ToString();
        }
        #endregion

        /// <summary>
        /// GESTIONE LICENZA NUOVO CHIAVI
        /// </summary>
        internal static AssetCollection GetAssetsByAuthenticate(string user, string pw)
        {
            try
            {
                ServicePointManager.Expect100Continue = false;
                EndpointAddress address = new EndpointAddress(System.Configuration.ConfigurationManager.AppSettings["UserManagerUrl"] ?? "http://usermanager.example/hdaws/UserManager.asmx");

                BasicHttpBinding bind = new BasicHttpBinding();
                UserManagerSoap userMan = new UserManagerSoapClient(bind, address);

                bind.MaxBufferSize = MAX_BUFFER_SIZE;
                bind.MaxBufferPoolSize = MAX_BUFFER_SIZE;
                bind.MaxReceivedMessageSize= MAX_BUFFER_SIZE;

                // The hash covers the user name plus the shifted password, which is also the
                // password value sent.
                string sPass = HDACrypto(pw);
                string hash = CreateHash(user + sPass);
                return userMan.GetAssetsByAuthenticate(user, sPass, hash);
            }
            catch (Exception ex)
            {
                // Every exception collapses to null, which the activation controller reports as no
                // response from the service.
                return null;
            }
        }


    }
}
