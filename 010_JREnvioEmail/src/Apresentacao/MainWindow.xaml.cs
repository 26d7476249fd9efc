/*
 * Settings window that loads the company's e-mail configuration through MotorMainWindow and binds
 * it as DataContext. LerTela builds a new configuration from the fields, carries over the
 * credentials and sender from the last one shown, and displays the result. After saving or
 * testing, the stored configuration is reloaded, and button errors go to TratarErro.
 */
using System;
using System.Windows;
using JREnvioEmail.Dominio.Entidades;
using JREnvioEmail.Servico;
using JREnvioEmail.Util;

namespace JREnvioEmail.Apresentacao
{
    /// <summary>
    /// Settings screen: shows the company's e-mail settings, tests, saves them and opens the Drive attachments.
    /// </summary>
    public partial class MainWindow : Window
    {
        private readonly MotorMainWindow _motor;
        private EmailConfiguracao _configuracao;

        public MainWindow(JREnvioEmailServico servico)
        {
            _motor = new MotorMainWindow(servico);
            InitializeComponent();
            Title += _motor.ObterVersao();
            // With no stored configuration, an empty address and blank settings are shown so the
            // screen still binds.
            Exibir(_motor.ObterConfiguracaoEmail() ?? new EmailConfiguracao(new EnderecoEmail(""), "", true));
        }

        private void Exibir(EmailConfiguracao configuracao)
        {
            _configuracao = configuracao;
            DataContext = configuracao;
            // The password is set directly on TxBoxSenha; Exibir is where it gets filled.
            TxBoxSenha.Password = configuracao.Senha;
        }

        private EmailConfiguracao LerTela()
        {
            // The credentials and sender are not on screen, so they come from _configuracao; the
            // constructor's Exibir makes sure it is set.
            var configuracao = new EmailConfiguracao(new EnderecoEmail(TbEmail.Text.Trim()), TxBoxSenha.Password, TbSMTP.Text.Trim(), TbPorta.Text,
                CbSSL.IsChecked == true, CbAutenticacao.Text, _configuracao.CredencialDoCliente, _configuracao.CredencialdoSistema, _configuracao.Remetente);
            Exibir(configuracao);
            return configuracao;
        }

        private void BtCredencial_Click(object sender, RoutedEventArgs e)
        {
            string credencial = _motor.ObterCredencial();

            // A blank credential changes nothing; otherwise it is attached to a fresh read of the
            // screen.
            if (!string.IsNullOrWhiteSpace(credencial))
                LerTela().AdicionarCredencialDoSistema(credencial);
        }

        private void BtAnexos_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                _motor.ExibirAnexosGmail(LerTela(), this);
            }
            catch (Exception ex)
            {
                ex.TratarErro();
            }
        }

        private void BtTestar_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                var tela = new TelaParaTesteDeEmail() { Owner = this };
                tela.ShowDialog();

                // Closing the dialog without confirming sends nothing.
                if (!tela.EhParaTestar)
                    return;

                _motor.TestarEmail(LerTela(), tela.EmailTeste);
                // Reloads through the motor, replacing what LerTela displayed.
                Exibir(_motor.ObterConfiguracaoEmail());
                MessageBox.Show("E-mail de teste enviado.", "Teste", MessageBoxButton.OK, MessageBoxImage.Information);
            }
            catch (Exception ex)
            {
                ex.TratarErro();
            }
        }

        private void BtSalvar_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                _motor.SalvarConfiguracaoEmail(LerTela());
                Exibir(_motor.ObterConfiguracaoEmail());
                MessageBox.Show("Configurações salvas.", "Salvar", MessageBoxButton.OK, MessageBoxImage.Information);
            }
            catch (Exception ex)
            {
                ex.TratarErro();
            }
        }
    }
}
