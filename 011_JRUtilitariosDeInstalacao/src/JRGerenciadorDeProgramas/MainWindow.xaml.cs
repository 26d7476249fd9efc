using Compartilhado.Util;
using JRUtilitariosDeInstalacao.Apresentacao;
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Servico;
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace JRGerenciadorDeProgramas
{
    /// <summary>
    /// Lists the programs of the update server with their status on this computer; the chosen one
    /// is installed, updated or uninstalled in its own window, then the list is read again.
    /// </summary>
    public partial class MainWindow : Window
    {
        private JRUtilitarioServico _servico;

        public MainWindow()
        {
            InitializeComponent();
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                _servico = new JRUtilitarioServico();
                ListaDeProgramas.ItemsSource = _servico.ProgramasJr;
            }
            catch (Exception ex)
            {
                CompartilhadoUtilTratarErros.TratarErro(ex);
                Close();
            }
        }

        private ProgramaJR ProgramaSelecionado => ListaDeProgramas.SelectedItem as ProgramaJR;

        private void ListaDeProgramas_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                ListaDeLogs.ItemsSource = ProgramaSelecionado == null ? null : _servico.ObterListaDeLogs(ProgramaSelecionado.DadosDoAplicativo.Nome).ToList();
            }
            catch (Exception ex)
            {
                CompartilhadoUtilTratarErros.TratarErro(ex);
            }
        }

        private void btInstalar_Click(object sender, RoutedEventArgs e) =>
            Executar(programa => new InstaladorPadrao(programa.Servico.ObterServicoInstalacao()));

        private void btAtualizar_Click(object sender, RoutedEventArgs e) =>
            Executar(programa => new AtualizadorPadrao(programa.Servico.ObterServicoAtualizacao()));

        private void btDesinstalar_Click(object sender, RoutedEventArgs e) =>
            Executar(programa => new DesinstaladorPadrao(programa.Servico.ObterServicoDesinstalacao()));

        /// <summary>
        /// The program's arguments go to the chosen service (the backup install reads the
        /// connection from them); the list is read again once the window closes.
        /// </summary>
        private void Executar(Func<ProgramaJR, Window> obterJanela)
        {
            try
            {
                var programa = ProgramaSelecionado;
                ProgramaJR.EhValido(programa);
                programa.DefinirArgumentos(Environment.GetCommandLineArgs().Skip(1).ToArray());

                obterJanela(programa).ShowDialog();

                _servico.AtualizarListaDeProgramasJR();
                ListaDeProgramas.ItemsSource = _servico.ProgramasJr;
            }
            catch (Exception ex)
            {
                CompartilhadoUtilTratarErros.TratarErro(ex);
            }
        }
    }
}
