/*
 * Generic list that converts to and from data-contract XML under the shared Consts namespace;
 * SlotCollection builds on it.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;
using System.Xml;
using System.IO;
using System.Text;

namespace quariRa.Model
{
    //The DataContract.Namespace should be defined correctly to follow the Integra Network, like this example:
    // [DataContract( Namespace="http://schemas.datacontract.org/2004/07/Drarefen.Integra.Model")]
    
    [CollectionDataContract(Namespace = Consts.IntegraModelNamespace)]
    public class IntegraList<T> : List<T>
    {
        public static IntegraList<T> CreateFromXml(string xml)
        {

            XmlReader reader = XmlReader.Create(new StringReader(xml));

            // Always reads the contract of IntegraList<T> itself, so the result is that type even
            // when called through a subclass such as SlotCollection.
            IntegraList<T> response = (IntegraList<T>)new DataContractSerializer(typeof(IntegraList<T>)).ReadObject(reader);

            return response;
        }

        public string ToXmlString()
        {

            MemoryStream xmlStream = new MemoryStream();
            
            // Uses the runtime type, so a subclass writes its own contract; the serializer writes
            // UTF-8, matching the decoding below.
            DataContractSerializer serializer=new DataContractSerializer(this.GetType());
            serializer.WriteObject(xmlStream,this);
            xmlStream.Position = 0;
            string xmlString = Encoding.UTF8.GetString(xmlStream.ToArray());

            return xmlString;
        }

    }

    internal class Consts
    {
        public const string IntegraModelNamespace = "http://schemas.datacontract.org/2004/07/DrareFen.Integra.Model";
    }

}
