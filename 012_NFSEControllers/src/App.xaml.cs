/*
 * Starts the WPF program by showing the main window. The command-line arguments then go to the
 * matching NFS-e controller, which receives the window's status label. Operations are chosen by
 * exact string, and a Betha or Publica prefix picks that family's controllers. A Publica operation
 * also turns its city name into an EPrefeitura.
 */
using System.Security.Cryptography.X509Certificates;
using System.Windows;
using System.Windows.Controls;
using NFSE.Controllers;
using NFSE.Controllers.Publica;
using NFSE.Servicos;

namespace NFSE
{
    /// <summary>
    /// Start: the first argument names the operation, the rest are the controller's parameters in
    /// their order (a certificate by its subject name, a city by its EPrefeitura name). The
    /// controller shows its progress in the window and ends the program.
    /// </summary>
    public partial class App : Application
    {
        protected override void OnStartup(StartupEventArgs e)
        {
            base.OnStartup(e);
            MainWindow janela = new MainWindow();
            janela.Show();
            // Runs on the UI thread once the window is visible, so the label exists when a
            // controller writes to it.
            Executar(e.Args, janela.lblStatus);
        }

        private static X509Certificate2 Certificado(string nome)
        {
            return new AssinaturaDigital().BuscaNome(nome);
        }

        private static EPrefeitura Prefeitura(string nome)
        {
            // Enum.Parse is case-sensitive here and throws ArgumentException for a name that is
            // not in EPrefeitura.
            return (EPrefeitura)System.Enum.Parse(typeof(EPrefeitura), nome);
        }

        public static void Executar(string[] a, Label label)
        {
            // With no arguments the switch gets an empty string and falls to the default branch; a
            // known operation with too few arguments throws IndexOutOfRangeException.
            switch (a.Length > 0 ? a[0] : "")
            {
                case "Enviar": new EnviarController().Enviar(a[1], a[2], a[3], label); break;
                case "ConsultarSit": new ConsultarSitController().Enviar(a[1], a[2], a[3], a[4], a[5], label); break;
                case "ConsultarLote": new ConsultarLoteController().ConsultarLote(a[1], a[2], a[3], a[4], a[5], label); break;
                case "ConsultarRps":
                    // a[1] is the CNPJ, a[2] the municipal registration and a[3] the protocol;
                    // a[1] and a[4] also go as P1 and P2, and only the returned situation is
                    // shown.
                    ConsultarSituacaoLoteRpsEnvio envio = new ConsultarSituacaoLoteRpsEnvio { Prestador = new tcIdentificacaoPrestador { Cnpj = a[1], InscricaoMunicipal = a[2] }, Protocolo = a[3] };
                    label.Content = "Situação: " + new ConsultarRps().ConsultarLoteRps(envio, new ddDuasStrings { P1 = a[1], P2 = a[4] }).Situacao;
                    break;
                // The certificate's position varies: a[2] here and for Betha.RecepcionarLote and
                // Betha.Cancelar, a[5] for the two Betha queries.
                case "SimpliisGerarNfs": new SimpliisGerarNfsController().GerarNfs(a[1], label, Certificado(a[2])); break;
                case "Betha.RecepcionarLote": new Controllers.Betha.RecepcionarLoteController().RecepcionarLote(a[1], label, Certificado(a[2]), a[3], a[4], a[5]); break;
                case "Betha.ConsultarSitLote": new Controllers.Betha.ConsultarSitLoteController().ConsultarLote(a[1], a[2], a[3], a[4], Certificado(a[5]), label); break;
                case "Betha.ConsultarLote": new Controllers.Betha.ConsultarLoteController().ConsultarLote(a[1], a[2], a[3], a[4], Certificado(a[5]), label); break;
                case "Betha.Cancelar": new Controllers.Betha.CancelarController().Cancelar(a[1], label, Certificado(a[2])); break;
                // Every Publica operation reads a[1] as the city, a[2] as the controller's
                // parameter and a[3] as the certificate; DownloadXML is the one that gets no
                // label.
                case "Publica.GerarNfs": new PublicaGerarNfsController(Prefeitura(a[1])).GerarNfs(a[2], label, Certificado(a[3])); break;
                case "Publica.DownloadXML": new PublicaGerarNfsController(Prefeitura(a[1])).DownloadXML(a[2], Certificado(a[3])); break;
                case "Publica.Cancelar": new PublicaCancelarController(Prefeitura(a[1])).Cancelar(a[2], label, Certificado(a[3])); break;
                case "Publica.CancelarNFSe": new PublicaCancelarController(Prefeitura(a[1])).CancelarNFSe(a[2], label, Certificado(a[3])); break;
                case "Publica.ConsultaRPS": new PublicaNFSeConsultarController(Prefeitura(a[1])).ConsultaRPS(a[2], label, Certificado(a[3])); break;
                case "Publica.ConsultaLoteRPS": new PublicaNFSeConsultaTokenController(Prefeitura(a[1])).ConsultaLoteRPS(a[2], label, Certificado(a[3])); break;
                // Example: the arguments Foo 1 show "Operação desconhecida: Foo 1".
                default: label.Content = "Operação desconhecida: " + string.Join(" ", a); break;
            }
        }
    }
}
