/*
 * Implements IStudioBridge for COM callers by passing patient, clinical-diary and clinical-section
 * calls straight to an inner IStudioBridge given at construction. Program start and end, action
 * sending, debug mode and Show are left to subclasses.
 */
using System.Runtime.InteropServices;

namespace valvivex.Integra.Connector
{
    /// <summary>
    /// With ClassInterfaceType.None, COM clients get no generated class interface and reach the
    /// object only through the interfaces it implements, such as IStudioBridge.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None)]
    public abstract class StudioBridge: IStudioBridge
    {
        /// <summary>
        /// Set once by the constructor and used by every forwarding member, so a null here makes
        /// those calls throw NullReferenceException.
        /// </summary>
        private readonly IStudioBridge _studioBridge;

        protected StudioBridge(IStudioBridge studioBridge)
        {
            _studioBridge = studioBridge;
        }

        /// <summary>
        /// Write-only; the value goes straight to the inner bridge and is not kept here.
        /// </summary>
        public object CallerObject
        {
            set
            {
                _studioBridge.CallerObject = value;
            }
            
        }

        public void DiarioClinicoUpdate(string idTipoOperazione, string idSezione, string idRegistrazione)
        {
            _studioBridge.DiarioClinicoUpdate(idTipoOperazione, idSezione, idRegistrazione);
        }

        public void EventoSezioneClinica(string idTipoOperazione, string idSezione, string idRegistrazione, string xmlDetailedSectionInfo)
        {
            _studioBridge.EventoSezioneClinica(idTipoOperazione, idSezione, idRegistrazione, xmlDetailedSectionInfo);
        }

        /// <summary>
        /// lCancel is passed by reference, so a value set by the inner bridge reaches the caller
        /// and can cancel the operation.
        /// </summary>
        public void EventoSezioneClinicaValidate(string IdTipoOperazione, string IdSezione, string XmlDetailedSectionInfo, ref bool lCancel)
        {
            _studioBridge.EventoSezioneClinicaValidate(IdTipoOperazione, IdSezione, XmlDetailedSectionInfo, ref lCancel);
        }

        public void PatientClose(string xmlPatientClose)
        {
            _studioBridge.PatientClose(xmlPatientClose);
        }

        public void PatientDelete(string xmlPatientDelete)
        {
            _studioBridge.PatientDelete(xmlPatientDelete);
        }

        public void PatientInsert(string xmlPatientInsert)
        {
            _studioBridge.PatientInsert(xmlPatientInsert);
        }

        public void PatientOpen(string xmlPatientOpen)
        {
            _studioBridge.PatientOpen(xmlPatientOpen);
        }

        public void PatientUpdate(string xmlPatientUpdate)
        {
            _studioBridge.PatientUpdate(xmlPatientUpdate);
        }

        /// <summary>
        /// These six members are not forwarded, and each subclass must supply them.
        /// </summary>
        public abstract void ProgramEnd(string xmlProgramEnd);

        public abstract void ProgramStart(string xmlProgramStart);

        public abstract void SendAction(string action, string xmlSerialization);

        public abstract string SendActionAndWaitResponse(string action, string xmlSerialization);

        public abstract void SetDebugMode(bool debug);

        public abstract string Show();
    }
}
