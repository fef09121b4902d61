using System.Runtime.Serialization;
using System;
using System.Xml.Serialization;


// le classi che condividono la stesso namespaces 
// sono associate ad un client side che implementa la possibilità
// di serializzare/deserializzare da/a xml
namespace quariRa.Model
{
    //modello custom di licensing valvivexIntegraLic
    //con le slot chiave-valore si è deciso di lasciare
    //la possibilità di poter inserire filtri di qualsiasi tipo



    [DataContract(Namespace = Consts.IntegraModelNamespace)]
    public class Slot
    {
        public Slot()
        {
        }
        public Slot(string chiave, string valore)
        {
            _chiave = chiave;
            _valore = valore;
        }

        private string _chiave;
        private string _valore;
        [DataMember()]
        public string Chiave
        {
            get { return _chiave; }
            set { _chiave = value; }
        }
        [DataMember()]
        public string Valore
        {
            get { return _valore; }
            set { _valore = value; }
        }


    }

    public class Cliente
    {
        private int? _InternalId;
        private string _DSNetworkID;
        private string _Medico;
        private string _CodiceFiscale;

        [DataMember()]
        public int? InternalId
        {
            get { return _InternalId; }
            set { _InternalId = value; }
        }

        [DataMember()]
        public string DSNetworkID
        {
            get { return _DSNetworkID; }
            set { _DSNetworkID = value; }
        }

        [DataMember()]
        public string Medico
        {
            get { return _Medico; }
            set { _Medico = value; }
        }

        [DataMember()]
        public string CodiceFiscale
        {
            get { return _CodiceFiscale; }
            set { _CodiceFiscale = value; }
        }
        private string _UserName;
        private string _Password;
        [DataMember()]
        public string UserName
        {
            get { return _UserName; }
            set { _UserName = value; }
        }
        
        [DataMember()]
        public string Password
        {
            get { return _Password; }
            set { _Password = value; }
        }
    }
    // la classe SlotCollection gestisce la lista delle slot come tupla chiave-valore
    public class SlotCollection : IntegraList<Slot>
    {
        public Slot GetBySlotName(string name)
        {
            foreach (Slot s in this)
            {
                if (s.Chiave.ToLower() == name.ToLower())
                {
                    return s;
                }
            }

            return null;
        }

        //Override the Add method to ensure that when a slot
        //of the same name is added it overrides the existing value,
        //thus making Slot assignments "Last one wins"

        public void Add(Slot item)
        {
            for (int i = this.Count - 1; i >= 0; i--)
            {
                if (this[i].Chiave.ToLower() == item.Chiave.ToLower())
                {
                    this.RemoveAt(i);
                }
            }
            base.Add(item);
        }
       

    }

}
