/*
 * Window that, once displayed, queries the status of one protocol on a worker thread, reports the
 * result or the error in a message box and then closes itself.
 */
using System;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using EnvioDeArquivosXML;

namespace PAFECF_EnvioXML
{
	/// <summary>
	/// Interaction logic for ConsultaProtocolo.xaml
	/// </summary>
	public partial class ConsultaProtocolo : Window
	{
		string _conexao;
		string _protocolo;

		public ConsultaProtocolo(string conexao, String protocolo)
		{
			this.InitializeComponent();
			_conexao = conexao;
			_protocolo = protocolo;
		}

		/// <summary>
		/// Runs on the worker thread started by Window_ContentRendered; the query results are read
		/// from the object straight after it is constructed.
		/// </summary>
		private void Processo()
		{
			var consulta = new EnvioDeArquivosXML.ConsultaProtocolo(_conexao, AppDomain.CurrentDomain.BaseDirectory, _protocolo);

			// No error (null or empty) and the literal "Sucesso" both count as success; anything else
			// shows the error text.
			if (string.IsNullOrEmpty(consulta._Erro) || consulta._Erro == "Sucesso")
				MessageBox.Show("Protocolo " + _protocolo + "\nSituação=" + consulta.codigoSituacao + "\nMensagem=" + consulta.mensagem, "Retorno da consulta", MessageBoxButton.OK, MessageBoxImage.Information);
			else
				MessageBox.Show(consulta._Erro, "Erro!", MessageBoxButton.OK, MessageBoxImage.Stop);

			// Close must run on the UI thread, so it is queued through the dispatcher rather than
			// called from this worker thread.
			System.Windows.Application.Current.Dispatcher.BeginInvoke(
			   new Action(() => this.Close()));
		}

		#region inicializacao
		private void Window_Loaded(object sender, RoutedEventArgs e)
		{

		}
		#endregion inicializacao

		private void Window_ContentRendered(object sender, EventArgs e)
		{
			Topmost = false;
			// Starting the query only after content is rendered lets the window appear first, and
			// the UI thread stays free while the worker runs.
			System.Threading.Thread updateWorker = new System.Threading.Thread(Processo);
			updateWorker.Start();
		}
	}
}
