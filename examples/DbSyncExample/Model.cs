// Due versioni del modello LINQ to SQL di un piccolo ambulatorio, come le genera SqlMetal: la V1 e' lo
// schema di un database gia' in uso; la V2 aggiunge Pazienti.DataNascita, toglie Pazienti.Telefono e
// aggiunge la tabella Visite con la chiave esterna verso Pazienti.
using System;
using System.Data.Linq;
using System.Data.Linq.Mapping;

namespace DbSyncExample.V1
{
    public class Ambulatorio : DataContext
    {
        public Ambulatorio(string connection) : base(connection) { }
        public Table<Paziente> Pazienti { get { return GetTable<Paziente>(); } }
    }

    [Table(Name = "Pazienti")]
    public class Paziente
    {
        [Column(IsPrimaryKey = true, CanBeNull = false)] public int Id;
        [Column(CanBeNull = false)] public string Cognome;
        [Column] public string Nome;
        [Column] public string Telefono;
    }
}

namespace DbSyncExample.V2
{
    public class Ambulatorio : DataContext
    {
        public Ambulatorio(string connection) : base(connection) { }
        public Table<Paziente> Pazienti { get { return GetTable<Paziente>(); } }
        public Table<Visita> Visite { get { return GetTable<Visita>(); } }
    }

    [Table(Name = "Pazienti")]
    public class Paziente
    {
        [Column(IsPrimaryKey = true, CanBeNull = false)] public int Id;
        [Column(CanBeNull = false)] public string Cognome;
        [Column] public string Nome;
        [Column] public DateTime? DataNascita;

        private EntitySet<Visita> _visite = new EntitySet<Visita>();
        [Association(Name = "FK_Visite_Pazienti", Storage = "_visite", ThisKey = "Id", OtherKey = "PazienteId")]
        public EntitySet<Visita> Visite { get { return _visite; } set { _visite.Assign(value); } }
    }

    [Table(Name = "Visite")]
    public class Visita
    {
        [Column(IsPrimaryKey = true, CanBeNull = false)] public int Id;
        [Column(CanBeNull = false)] public int PazienteId;
        [Column(CanBeNull = false)] public DateTime Data;
        [Column] public string Note;
        [Column] public decimal? Importo;

        private EntityRef<Paziente> _paziente;
        [Association(Name = "FK_Visite_Pazienti", Storage = "_paziente", ThisKey = "PazienteId", OtherKey = "Id", IsForeignKey = true)]
        public Paziente Paziente { get { return _paziente.Entity; } set { _paziente.Entity = value; } }
    }
}
