using JRUtilitariosDeInstalacao.Servico;
using System.Threading.Tasks;

namespace JR_Download_WPF.Aplicacao
{
    /// <summary>
    /// The update engine of JRUtilitariosDeInstalacao as the window uses it: the update runs in the
    /// background, so the window's polling sees each step while it runs.
    /// </summary>
    public class MotorDownloadJR : JRUtilitarioAtualizadorServico
    {
        public MotorDownloadJR(MainWindow janela) : base(App.EhParaAtualizarSomenteOPainel)
        {
        }

        public new Task Atualizar() => Task.Run(() => base.Atualizar());

        public bool ObterSeInstalacaoFoiFinalizada() => ObterSeFoiFinalizado();
    }
}
