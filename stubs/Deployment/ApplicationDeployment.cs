// Stand-in for ClickOnce's System.Deployment.Application.ApplicationDeployment, which Mono does
// not have and this machine cannot deploy with. Compiled into DorvoNia: nothing here is ever
// network-deployed, so Module1.Main reports the assembly version.
namespace System.Deployment.Application
{
    internal class ApplicationDeployment
    {
        public static bool IsNetworkDeployed { get { return false; } }
        public static ApplicationDeployment CurrentDeployment { get { throw new InvalidOperationException("Not network deployed"); } }
        public Version CurrentVersion { get { return null; } }
    }
}
