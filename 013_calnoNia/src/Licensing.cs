/*
 * Answers a component-licence check that arrives as an XML slot array. CheckLicense reads the
 * product GUID, company code and check value from the request. It asks getPathComponentActive
 * whether the registry marks that integration as active for that company. It appends S or N to the
 * check value, transforms it through a late-bound COM helper, and wraps the result in a reply
 * built by CreateResponse. No state is kept between calls.
 */
namespace calnoNia {
    using System;
    using System.Xml;
    using Microsoft.Win32;

    public class Licensing
    {
        private bool getPathComponentActive(string CodiceFiscale, string guidIntegrazione)
        {
            
            // The company code becomes the last subkey, so each company has its own set of flags
            // under the same parent key.
            string ecrmKey = @"HKEY_LOCAL_MACHINE\SOFTWARE\VALVIVEX\JALNENOR\Integrazioni\Integra\"+ CodiceFiscale;
            string val = "";

            // Each GUID is compared exactly and case-sensitively, and selects which registry value
            // name to read. The checks are not chained with else, but the GUIDs differ, so at most
            // one sets val. Three different GUIDs share one value name.
            if (guidIntegrazione.Equals("1637A9C6-5D15-4DEE-AAA8-F270D8F05969"))
            {
                val = "IntegraSANIARP";
            }

            if (guidIntegrazione.Equals("BC628615-4DCA-4B75-B467-1EFDAE1B8DBB"))
            {
                val = "IntegraMESIR";
            }

            if (guidIntegrazione.Equals("2B7DEE09-F27A-4D26-97F2-78E1CA9D29A1"))
            {
                val = "IntegraToscana";
            }

            if (guidIntegrazione.Equals("D8140928-7C53-480D-B341-2EB747328FF5"))
            {
                val = "IntegraDOGE";
            }

            if (guidIntegrazione.Equals("FF2961BE-E6EA-47D2-BC91-7275F8482446"))
            {
                val = "IntegraSAL";
            }

            if (guidIntegrazione.Equals("F2F4DB72-E8F0-11DF-B5F9-116FDFD72085"))
            {
                val = "IntegraMEDIR";
            }

            if (guidIntegrazione.Equals("C3F30A66-7897-11DF-AEB9-0C48E0D72085"))
            {
                val = "IntegraSIST";
            }

            if (guidIntegrazione.Equals("9C3890CB-80C2-47B4-9E06-D2A369DCA861"))
            {
                val = "IntegraREFI";
            }
            if (guidIntegrazione.Equals("614c02a0-7ddd-11df-8c4a-0800200c9a66"))
            {
                val = "IntegraACN2009";
            }
            if (guidIntegrazione.Equals("7d1591af-f5c4-4c04-9fae-eee92743aa6b"))
            {
                val = "IntegraACN2009";
            }
            if (guidIntegrazione.Equals("3BD36361-008B-464f-A842-FC82DA2ADDE3"))
            {
                val = "IntegraACN2009";
            }
            if (guidIntegrazione.Equals("FF361561-1C51-4954-B619-8C26792B56BE"))
            {
                val = "IntegraSIRPE";
            }
            if (guidIntegrazione.Equals("BD1A99A2-01AD-40DD-8888-F22EBC0CCFBA"))
            {
                val = "IntegraMIRFVG";
            }
            if (guidIntegrazione.Equals("D3B1C00D-6B9B-4443-A340-79093FA9AB6B"))
            {
                val = "IntegraSISS";
            }
            if (guidIntegrazione.Equals("02CAFB55-74FE-4336-9382-1844C59545E3"))
            {
                val = "IntegraCRS_SISS";
            }

            Boolean componenteAttivo= false;

            // If the key exists but the value does not, GetValue returns the supplied default
            // "False", which parses to false.
            String attivaCertificatoServizio =
            Microsoft.Win32.Registry.GetValue(ecrmKey, val
            , "False").ToString();

            // TryParse accepts only True or False, in any letter case. Any other stored text, such
            // as "1", counts as inactive rather than throwing.
            if (Boolean.TryParse(attivaCertificatoServizio, out componenteAttivo))
            {
                return componenteAttivo;
            }
            else
            {
                return false;
            }

        }

        public string CheckLicense(string prms)
        {
            // restituisce la chek di validazione della licenza componente
            
            System.Xml.XmlDocument xmlSettings = new System.Xml.XmlDocument();
            // The prefix registered below must match the request's namespace. Otherwise the XPath
            // queries match nothing.
            xmlSettings.LoadXml(prms);
            
            System.Xml.XmlNamespaceManager ns  = new System.Xml.XmlNamespaceManager(xmlSettings.NameTable);
            ns.AddNamespace("valvivex", "http://schemas.datacontract.org/2004/07/DrareFen.Integra.Model");             

            // The request must contain the productguid, usercode and checkvalue slots. The lookup
            // relies on each node being found.
            string guidIntegrazione= xmlSettings.SelectSingleNode("//valvivex:ArrayOfSlot/valvivex:Slot[valvivex:Chiave='productguid']/valvivex:Valore",ns).InnerText ;
            string codFiscAzienda = xmlSettings.SelectSingleNode("//valvivex:ArrayOfSlot/valvivex:Slot[valvivex:Chiave='usercode']/valvivex:Valore", ns).InnerText;

            string attiva = "N";
            if (getPathComponentActive(codFiscAzienda, guidIntegrazione))
            {
                attiva = "S";
            }
            else
            {
                attiva = "N";
            }
            String checkLic = xmlSettings.SelectSingleNode("//valvivex:ArrayOfSlot/valvivex:Slot[valvivex:Chiave='checkvalue']/valvivex:Valore", ns).InnerText ;

            // The helper is created from its ProgID and called through InvokeMember, so there is
            // no compile-time reference to it. It must be registered on the machine.
            object oCrypto = Activator.CreateInstance(Type.GetTypeFromProgID("valvivexLicHelper.cHelper"));
            // The active flag is bound into the encrypted value by appending it to the check
            // string. For example, "ABC" with an active component becomes "ABCS" before
            // encryption, and "ABCN" otherwise.
            checkLic = (string)oCrypto.GetType().InvokeMember("Crypto"
            , System.Reflection.BindingFlags.InvokeMethod, null, oCrypto, new object[] { checkLic + attiva, "YOUR_LICENSING_KEY" });

            // Every reply reports a non-demo licence with zero demo days remaining.
            return CreateResponse(checkLic, "N", 0);

        }



        public void InstallLicense(string prms)
        {
        }

        private string CreateResponse(string CryptoChk, string demo, long ggDemoResidui)
        {
            String outPrms; 
            // The reply is built by plain string concatenation, in the same default namespace as
            // the request. The slots come in a fixed order: checkresponse, demolicense, demogg.
            outPrms = @"<ArrayOfSlot xmlns=" + '"' + @"http://schemas.datacontract.org/2004/07/DrareFen.Integra.Model" + '"' + " xmlns:i=" +  '"' + "http://www.w3.org/2001/XMLSchema-instance" +'"' + ">";
            outPrms = outPrms + "<Slot><Chiave>checkresponse</Chiave><Valore>" + CryptoChk + "</Valore></Slot>";
            outPrms = outPrms + "<Slot><Chiave>demolicense</Chiave><Valore>" + demo + "</Valore></Slot>";
            outPrms = outPrms + "<Slot><Chiave>demogg</Chiave><Valore>" + ggDemoResidui.ToString() + "</Valore></Slot>";
            outPrms = outPrms + "</ArrayOfSlot>";

            return outPrms;


        }

    }
}
