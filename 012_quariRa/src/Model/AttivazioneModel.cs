/*
 * Carries the activation dialog's input and outcome. The constructor creates cliente so the
 * controller can read InternalId and set credentials without a null check.
 */
using quariRa.UserManager;

namespace quariRa.Model
{
    public class AttivazioneModel
    {
        public AttivazioneModel()
        {
            cliente = new Cliente();

        }

        public bool result { set; get; }
        public bool ServiceResult { set; get; }
        public Cliente cliente { set; get; }
        public AssetCollection Assets { get; set; }
        public string productGuid { get; set; }
        public string checkvalue { get; set; }
        public bool IsCollaboratore { get; set; }
    }

}
