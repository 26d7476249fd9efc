/*
 * Manages IIS on the local machine. If the W3SVC service is not running, IIS features are enabled
 * through DISM, with a feature list chosen by Windows version. Sites are added, started, stopped
 * or removed with appcmd, and the service is restarted with iisreset. Every command goes through
 * the elevated batch helper, so failures are only printed to the console.
 */
using Compartilhado.Servicos;
using System;
using System.ServiceProcess;

namespace Compartilhado.Util
{
    public class Util_IIS
    {
        public static string UsuarioIIS = "IIS_IUSRS";

        public static void VerificarIIS()
        {
            if (ObterIISEstahAtivo()) return;
            AtivarIIS();
        }

        public static void ReiniciarServicoIIS()
        {
            UtilCMD.ExecutarCommandNoCmdComoAdministrator("iisreset");
        }

        public static void IniciarServicoIIS()
        {
            UtilCMD.ExecutarCommandNoCmdComoAdministrator("iisreset /start");
        }

        private static bool ObterIISEstahAtivo()
        {
            // Any error, such as the service not being installed, counts as not running, which
            // makes VerificarIIS try to enable IIS.
            try
            {
                using (ServiceController ServiceController = new ServiceController())
                {
                    ServiceController.MachineName = "localhost";
                    ServiceController.ServiceName = "w3svc";
                    return ServiceController.Status == ServiceControllerStatus.Running;
                }
            }
            catch 
            { 
                return false; 
            } 
        }

        private static void AtivarIIS()
        {
            // Versions below 6, and 6.0, are rejected. Windows 7 reports 6.1 and gets the longer
            // list of features. Later systems get the shorter list with /All, which makes DISM
            // also enable any parent features.
            var version = Environment.OSVersion.Version;
            string comando = "";
            if (version.Major < 6) throw new Exception("Sistema Operacional não suportado");

            if (version.Major >= 6)
            {
                if (version.Major == 6 && version.Minor == 0) throw new Exception("Sistema Operacional não suportado");
                if (version.Major == 6 && version.Minor == 1)
                {
                    comando = " /FeatureName:WAS-WindowsActivationService /FeatureName:WAS-ProcessModel /FeatureName:WAS-NetFxEnvironment /FeatureName:WAS-ConfigurationAPI /FeatureName:IIS-WebServerRole /FeatureName:IIS-WebServerManagementTools /FeatureName:IIS-ManagementConsole /FeatureName:IIS-WebServer /FeatureName:IIS-ApplicationDevelopment /FeatureName:IIS-NetFxExtensibility /FeatureName:IIS-ASPNET /FeatureName:IIS-ISAPIExtensions /FeatureName:IIS-ISAPIFilter /FeatureName:IIS-CommonHttpFeatures /FeatureName:IIS-HttpErrors /FeatureName:IIS-DefaultDocument /FeatureName:IIS-StaticContent /FeatureName:IIS-DirectoryBrowsing /FeatureName:IIS-Performance /FeatureName:IIS-HttpCompressionStatic /FeatureName:IIS-Security /FeatureName:IIS-RequestFiltering /FeatureName:IIS-HealthAndDiagnostics /FeatureName:IIS-RequestMonitor /FeatureName:IIS-HttpLogging";
                }
                else
                {
                    comando = " /FeatureName:WAS-WindowsActivationService /FeatureName:WAS-ProcessModel /FeatureName:WAS-NetFxEnvironment /FeatureName:WAS-ConfigurationAPI /FeatureName:IIS-ManagementConsole /FeatureName:IIS-HttpErrors /FeatureName:IIS-DefaultDocument /FeatureName:IIS-StaticContent /FeatureName:IIS-DirectoryBrowsing /FeatureName:IIS-ASPNET45 /FeatureName:IIS-HttpCompressionStatic /FeatureName:IIS-RequestFiltering /FeatureName:IIS-HttpLogging /All";
                }
            }

            if (comando == "") return;
            UtilCMD.ExecutarCommandNoCmdComoAdministrator(@"Dism /Online /Enable-Feature "+comando);
        }

        public static void AdicionarSiteNoIIS(string nome,int porta,string caminhoPasta)
        {
            // Drops one trailing backslash, so the path ends right before the closing quote. An
            // empty path throws here.
            if (caminhoPasta[caminhoPasta.Length-1].Equals('\\')) caminhoPasta = caminhoPasta.Remove(caminhoPasta.Length-1, 1);

            UtilCMD.ExecutarCommandNoCmdComoAdministrator($"%windir%\\system32\\inetsrv\\appcmd add site /name:{UtilCMD.TratarArgumento(nome)} /bindings:\"http/*:{porta}:\" /physicalPath:\"{UtilCMD.TratarArgumento(caminhoPasta)}\"");
            // Sets the pool of the site's root application by OS: Windows 7 gets "ASP.NET v4.0"
            // and other systems get ".NET v4.5".
            UtilCMD.ExecutarCommandNoCmdComoAdministrator("%windir%\\system32\\inetsrv\\appcmd set site /site.name:" + UtilCMD.TratarArgumento(nome) + " /[path='/'].applicationPool:\"" + (MetodosPublicos.ObterSeEhWindows7() ? "ASP.NET v4.0" : ".NET v4.5") + "\"");

        }

        public static void DefinirStatusDeSiteIIS(string nome,bool ativo)
        {
            // Starts or stops the site by the name it was created with.
            UtilCMD.ExecutarCommandNoCmdComoAdministrator("%windir%\\system32\\inetsrv\\appcmd " + (ativo ? "Start" : "Stop") + " site /site.name:"+ UtilCMD.TratarArgumento(nome));
        }

        public static void RemoverSiteNoIIS(string nome)
        {
            UtilCMD.ExecutarCommandNoCmdComoAdministrator("%windir%\\system32\\inetsrv\\appcmd delete site \"" + UtilCMD.TratarArgumento(nome) +"\"");
        }
    }
}
