/*
 * COM contract the studio program calls. A write-only setter hands over the caller object, the
 * patient, program and clinical-section methods receive their data as XML strings, and the two
 * SendAction methods forward an action with its serialization, the second one returning a string.
 */
using System.Runtime.InteropServices;

namespace valvivex.Integra.Connector
{
    /// <summary>
    /// Interfaccia COM del bridge verso il programma dello studio: eventi paziente e clinici.
    /// </summary>
    [ComVisible(true)]
    public interface IStudioBridge
    {
        object CallerObject { set; }

        void DiarioClinicoUpdate(string idTipoOperazione, string idSezione, string idRegistrazione);

        void EventoSezioneClinica(string idTipoOperazione, string idSezione, string idRegistrazione, string xmlDetailedSectionInfo);

        /// <summary>
        /// lCancel is passed by reference so the implementation can hand a value back to the
        /// caller.
        /// </summary>
        void EventoSezioneClinicaValidate(string IdTipoOperazione, string IdSezione, string XmlDetailedSectionInfo, ref bool lCancel);

        void PatientClose(string xmlPatientClose);

        void PatientDelete(string xmlPatientDelete);

        void PatientInsert(string xmlPatientInsert);

        void PatientOpen(string xmlPatientOpen);

        void PatientUpdate(string xmlPatientUpdate);

        void ProgramEnd(string xmlProgramEnd);

        void ProgramStart(string xmlProgramStart);

        void SendAction(string action, string xmlSerialization);

        string SendActionAndWaitResponse(string action, string xmlSerialization);

        void SetDebugMode(bool debug);

        string Show();
    }
}
