// Stand-in for System.Deployment.Application.ApplicationDeployment, which Mono's System.Deployment.dll
// does not contain. Only the member ELBERIA reads: IsNetworkDeployed, false because a program run from
// a folder (not installed by ClickOnce) is not network deployed; on .NET the real class answers the
// same for such a program.
namespace System.Deployment.Application
{
    public class ApplicationDeployment
    {
        ApplicationDeployment() { }

        public static bool IsNetworkDeployed
        {
            get { return false; }
        }
    }
}
