// Tipi che il resto dell'interop nomina e che mancavano nel repository, nella forma che genera
// l'importazione di una type library. Di Replica ed EnumModeSyncro il repository non dà né GUID
// né membri: qui restano vuoti, perché nessun codice li usa.
namespace DraneMex {
    using System.Runtime.InteropServices;

    public interface Replica {
    }

    public enum EnumModeSyncro {
    }

    [ComImport]
    [Guid("578644BC-C43E-48BC-96DA-04122C283E66")]
    [CoClass(typeof(ReplicheClass))]
    public interface Repliche : _Repliche {
    }

    [ComVisible(false)]
    public delegate void __DataExchange_StatusEventHandler([In] [MarshalAs(UnmanagedType.BStr)] string sDescrizione, [In] byte nPercento, [In, Out] ref bool lCancel);

    [ComEventInterface(typeof(__DataExchange), typeof(__DataExchange_EventProvider))]
    [ComVisible(false)]
    [TypeLibType((short)16)]
    public interface __DataExchange_Event {
        event __DataExchange_StatusEventHandler Status;
    }

    /// <summary>
    /// Oggetto registrato sul connection point: riceve Status dal componente e lo passa al
    /// delegato sottoscritto.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None)]
    [TypeLibType((short)16)]
    public sealed class __DataExchange_SinkHelper : __DataExchange {
        public __DataExchange_StatusEventHandler m_StatusDelegate;
        public int m_dwCookie;

        internal __DataExchange_SinkHelper() {
        }

        public void Status(string sDescrizione, byte nPercento, ref bool lCancel) {
            if (m_StatusDelegate != null) {
                m_StatusDelegate(sDescrizione, nPercento, ref lCancel);
            }
        }
    }
}
