/*
 * Routes a command-line start to the fiscal-transmission window or windowless operation that
 * matches the first argument. OnStartup hooks a process-wide handler that shows any unhandled
 * exception in a message box. Application_Startup then sets the floating-point control word,
 * stores the arguments in the shared static mArgs and runs the branch for the command. Branches
 * that open no window of their own call Shutdown explicitly, while modal branches block in
 * ShowDialog until their window closes. With no arguments it only shows VersoesSistema.Version and
 * exits.
 */
using EnvioDeArquivosXML;
using PAFECF_EnvioXML.View;
using System;
using System.Windows;

namespace PAFECF_EnvioXML
{
	/// <summary>
	/// Holds the version string that the no-argument start-up shows in a message box.
	/// </summary>
	public static class VersoesSistema
	{
		public static string Version = "V81";
	}

	/// <summary>
	/// Interaction logic for App.xaml
	/// </summary>
	public partial class App : Application
	{
		/// <summary>
		/// Command-line arguments, set in Application_Startup and read by MainWindow; never null
		/// after Application_Startup runs, and an empty array when none were given.
		/// </summary>
		public static String[] mArgs;

		protected override void OnStartup(StartupEventArgs e)
		{
			// Subscribing before base.OnStartup raises the Startup event means exceptions thrown
			// from start-up handlers are already covered.
			AppDomain.CurrentDomain.UnhandledException += new UnhandledExceptionEventHandler(CurrentDomain_UnhandledException);
			base.OnStartup(e);
		}

		private void CurrentDomain_UnhandledException(object sender, UnhandledExceptionEventArgs e)
		{
			// Casts the thrown object to Exception and shows only its Message, without the stack
			// trace.
			Exception ExceptionSistema = (Exception)e.ExceptionObject;

			MessageBox.Show(ExceptionSistema.Message, "Erro!", MessageBoxButton.OK, MessageBoxImage.Stop);
		}

		/// <summary>
		/// Native _controlfp from the C runtime library, declared Cdecl; it writes the bits of the
		/// first argument that the second argument selects into the floating-point control word.
		/// </summary>
		[System.Runtime.InteropServices.DllImport("msvcr71.dll", CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
		private static extern int _controlfp(int n, int mask);
		const int _EM_INEXACT = 0x00000001;        // inexact (precision) 
		const int _EM_UNDERFLOW = 0x00000002;        // underflow 
		const int _EM_OVERFLOW = 0x00000004;        // overflow 
		const int _EM_ZERODIVIDE = 0x00000008;        // zero divide 
		const int _EM_INVALID = 0x00000010;        // invalid 
		const int _EM_DENORMAL = 0x00080000;        // denormal (MCW_DN only) 
		const int _PC_53 = 0x00010000;        // 53 bits precision 
		private void Application_Startup(object sender, StartupEventArgs e)
		{
			// The flags occupy separate bits, so adding them acts as a bitwise OR; this masks the
			// listed floating-point exceptions and selects 53-bit precision before any other
			// start-up work.
			_controlfp(_EM_INEXACT + _EM_UNDERFLOW + _EM_OVERFLOW + _EM_ZERODIVIDE + _EM_INVALID + _EM_DENORMAL + _PC_53, 0xFFFFF);

			// Normalises the arguments so every later test can use mArgs.Length without a null
			// check.
			if (e.Args.Length > 0)
				mArgs = e.Args;
			else
			{
				mArgs = new string[0];
			}


			if (mArgs.Length > 0)
			{
				// Defaults to true; a second argument of "RALTERO" turns it off, and a sixth argument
				// of "N" overrides it again for the 6-argument forms.
				Boolean _bEnviarUltimaRZIndividualmente = true;

				if (mArgs.Length > 1)
					_bEnviarUltimaRZIndividualmente = (mArgs[1] == "RALTERO" ? false : true);

				// With exactly four arguments, RZ opens EnvioRZ modally and leaves the application
				// running when it closes. Any other count needs at least five arguments, because
				// mArgs[4] is read, and mArgs[3] must parse as a 16-bit integer or Convert.ToInt16
				// throws.
				if (mArgs[0] == "RZ")
				{
					if (mArgs.Length == 4)
					{

						PAFECF_EnvioXML.View.EnvioRZ orelatorioRZ = new PAFECF_EnvioXML.View.EnvioRZ(mArgs[2], mArgs[3], true, mArgs[1]);
						orelatorioRZ.Activate();
						orelatorioRZ.Topmost = true;
						orelatorioRZ.ShowDialog();
					}
					else
					{
						// Example: RZ RALTERO a 12 b S first sets the flag false from mArgs[1],
						// then sets it true again here because mArgs[5] is not N.
						if (mArgs.Length == 6)
						{
							_bEnviarUltimaRZIndividualmente = (mArgs[5] == "N" ? false : true);
						}

						EnviandoRZ_Aguarde eaRZ = new EnviandoRZ_Aguarde(mArgs[2], Convert.ToInt16(mArgs[3]), mArgs[4], true, mArgs[1], _bEnviarUltimaRZIndividualmente);
						eaRZ.Activate();
						eaRZ.Topmost = true;
						eaRZ.ShowDialog();

						System.Windows.Application.Current.Shutdown(); //Sem esta linha, o windows não finaliza a task do aplicativo. 
					}
				}

				// This is a separate if, not an else of the RZ test. After either command, control
				// still reaches the CANCELARZ/REPROCESSAR/else chain, whose inner tests match
				// neither command.
				if (mArgs[0] == "CONSULTARZ")
				{

					if (mArgs.Length == 6)
					{
						_bEnviarUltimaRZIndividualmente = (mArgs[5] == "N" ? false : true);
					}

					// Four arguments open the ConsultaRZ grid, with mArgs[2], mArgs[3] and
					// mArgs[1] passed as serieImpressora, numeroCredencimento and conexao.
					if (mArgs.Length == 4)
					{
						ConsultaRZ orelatorioRZ = new ConsultaRZ(mArgs[2], mArgs[3], mArgs[1]);

						orelatorioRZ.Activate();
						orelatorioRZ.Topmost = true;
						orelatorioRZ.ShowDialog();
					}
					else if( mArgs.Length == 6 && !_bEnviarUltimaRZIndividualmente )
					{
						// Reached only with six arguments and mArgs[5] equal to N; it runs the
						// query without a window and then shuts down.
						EnvioRZ_RequisitoLVIII RequisitoLVIII = new EnvioRZ_RequisitoLVIII(mArgs[2], Convert.ToInt16(mArgs[3]), mArgs[4], mArgs[1], AppDomain.CurrentDomain.BaseDirectory);
						RequisitoLVIII.RZ_Conulta();

						System.Windows.Application.Current.Shutdown(); //Sem esta linha, o windows não finaliza a task do aplicativo. 
					}
					else
					{
						// Covers the remaining cases, such as five arguments, or six without N.
						// The progress window is modal and is raised to the top only when the flag
						// is true, so five arguments with RALTERO in mArgs[1] leave it behind
						// other windows.
						EnviandoRZ_Aguarde eaRZ = new EnviandoRZ_Aguarde(mArgs[2], Convert.ToInt16(mArgs[3]), mArgs[4], false, mArgs[1], _bEnviarUltimaRZIndividualmente);
						eaRZ.Topmost = false;
						eaRZ.Activate();
						if (_bEnviarUltimaRZIndividualmente)
							eaRZ.Topmost = true;

						eaRZ.ShowDialog();
					}
				}

				// CANCELARZ and REPROCESSAR share one argument layout, mArgs[1] through mArgs[4]
				// with mArgs[3] numeric. Both run without a window and shut down explicitly.
				if (mArgs[0] == "CANCELARZ")
				{
					EnvioRZ_RequisitoLVIII RequisitoLVIII = new EnvioRZ_RequisitoLVIII(mArgs[2], Convert.ToInt16(mArgs[3]), mArgs[4], mArgs[1], AppDomain.CurrentDomain.BaseDirectory);
					RequisitoLVIII.Cancelar();
					System.Windows.Application.Current.Shutdown(); //Sem esta linha, o windows não finaliza a task do aplicativo. 
				}else if (mArgs[0] == "REPROCESSAR")
				{
					EnvioRZ_RequisitoLVIII RequisitoLVIII = new EnvioRZ_RequisitoLVIII(mArgs[2], Convert.ToInt16(mArgs[3]), mArgs[4], mArgs[1], AppDomain.CurrentDomain.BaseDirectory);
					RequisitoLVIII.Reprocessar();
					System.Windows.Application.Current.Shutdown(); //Sem esta linha, o windows não finaliza a task do aplicativo. 
				}
				else
				{
					// With two arguments, ESTOQUE opens the pending list for mArgs[1]. With more,
					// mArgs[1] is parsed as a date in the current culture's format and mArgs[2] is
					// passed alongside it.
					if (mArgs[0] == "ESTOQUE")
					{
						if (mArgs.Length == 2)
						{
							EnvioEstoque_Pendente envioEstoque = new EnvioEstoque_Pendente(mArgs[1]);
							envioEstoque.Activate();
							envioEstoque.Topmost = true;
							envioEstoque.ShowDialog();
						}
						else
						{
							EnviandoEstoque_Aguarde enviandoEstoque = new EnviandoEstoque_Aguarde(Convert.ToDateTime(mArgs[1]), mArgs[2]);
							enviandoEstoque.Activate();
							enviandoEstoque.Topmost = true;
							enviandoEstoque.ShowDialog();
						}
					}

					// Passes mArgs[1] as the connection and mArgs[2] as the protocol to the
					// window, which runs the query once its content is rendered.
					if (mArgs[0] == "PROTOCOLO")
					{
						PAFECF_EnvioXML.ConsultaProtocolo consultaProtocolo = new PAFECF_EnvioXML.ConsultaProtocolo(mArgs[1], mArgs[2]);

						consultaProtocolo.Activate();
						consultaProtocolo.Topmost = true;
						consultaProtocolo.ShowDialog();
					}

					// Opens the taxpayer pending window when mArgs[1] is JRPDV, and the list
					// window for any other value of mArgs[1]; both are modal.
					if(mArgs[0] == "PENDENCIA")
					{
						ConsultaPendencia cp = new ConsultaPendencia(System.IO.Directory.GetCurrentDirectory());
						if(mArgs[1] == "JRPDV")
						{
							PAFECF_EnvioXML.View.PendenciasContribuinte pendencias = new PAFECF_EnvioXML.View.PendenciasContribuinte();
							pendencias.ShowDialog();
						}
						else
						{
							PAFECF_EnvioXML.View.PendenciasContribuinte_Lista lista = new PAFECF_EnvioXML.View.PendenciasContribuinte_Lista(mArgs[1]);
							lista.ShowDialog();
						}

					}

					if(mArgs[0] == "REDUCOES_PENDENTE_NO_FISCO")
					{
						int iQuantidadeArquivoPendenteReducaoZ = 0;
						// Counts the pending reduction files for mArgs[2], with mArgs[1] and the
						// application folder passed to the constructor.
						var requisitoLVIII = new EnvioRZ_RequisitoLVIII(mArgs[1], System.AppDomain.CurrentDomain.BaseDirectory);
						iQuantidadeArquivoPendenteReducaoZ = requisitoLVIII.Pendencias_ConsultaQuantidadePendente(mArgs[2]);
						String sMesagem = "";
						// A count of zero shows nothing. From 1 to 4 the basic notice is shown,
						// from 5 to 8 supplier advice is added, exactly 9 warns that the tenth
						// pending transmission blocks the program, and 10 or more show only the
						// blocked message; for example, 7 selects the second tier.
						if( iQuantidadeArquivoPendenteReducaoZ > 0 )
						{
							if (iQuantidadeArquivoPendenteReducaoZ < 5)
							{
								sMesagem = "HÁ " +
											iQuantidadeArquivoPendenteReducaoZ +
											" ARQUIVOS COM INFORMAÇÕES DA REDUÇÃO Z DO PAF-ECF PENDENTES DE TRANSMISSÃO AO FISCO." +
											" O CONTRIBUINTE PODE TRANSMITIR OS ARQUIVOS PELO MENU FISCAL POR MEIO DO COMANDO," +
											" TRANSMITIR ARQUIVOS COM INFORMAÇÕES DA REDUÇÃO Z DO PAF-ECF.";
							}
							else if (iQuantidadeArquivoPendenteReducaoZ >= 5 && iQuantidadeArquivoPendenteReducaoZ <= 8)
							{
								sMesagem = "HÁ " +
											iQuantidadeArquivoPendenteReducaoZ +
											" ARQUIVOS COM INFORMAÇÕES DA REDUÇÃO Z DO PAF-ECF PENDENTES DE TRANSMISSÃO AO FISCO." +
											" O CONTRIBUINTE PODE TRANSMITIR OS ARQUIVOS PELO MENU FISCAL POR MEIO DO COMANDO," +
											" TRANSMITIR ARQUIVOS COM INFORMAÇÕES DA REDUÇÃO Z DO PAF-ECF." +
											" VERIFIQUE COM O FORNECEDOR DO PROGRAMA A SOLUÇÃO DA PENDÊNCIA.";
							}
							else if (iQuantidadeArquivoPendenteReducaoZ == 9)
							{
								sMesagem = "HÁ " +
											iQuantidadeArquivoPendenteReducaoZ +
											" ARQUIVOS COM INFORMAÇÕES DA REDUÇÃO Z DO PAF-ECF PENDENTES DE TRANSMISSÃO AO FISCO." +
											" O CONTRIBUINTE PODE TRANSMITIR OS ARQUIVOS PELO MENU FISCAL POR MEIO DO COMANDO," +
											" TRANSMITIR ARQUIVOS COM INFORMAÇÕES DA REDUÇÃO Z DO PAF-ECF." +
											" A PARTIR DA 10ª TRANSMISSÃO PENDENTE, O SEU PROGRAMA SERÁ BLOQUEADO E SOMENTE SERÁ LIBERADO" +
											" APÓS TODAS AS TRANSMISSÕES SEREM REALIZADAS. VERIFIQUE URGENTEMENTE COM O FORNECEDOR DO PROGRAMA" +
											" A SOLUÇÃO DA PENDÊNCIA.";
							}
							else if (iQuantidadeArquivoPendenteReducaoZ > 9)
							{
								sMesagem = "SISTEMA BLOQUEADO POR PENDENCIA NO ENVIO DA RZ AO FISCO.";
							}
							MessageBox.Show(sMesagem.ToString(), "Atenção!", MessageBoxButton.OK, MessageBoxImage.Exclamation);
						}
						EnvioEstoque_RequisitoLIX RequisitoLIX = new EnvioEstoque_RequisitoLIX(System.AppDomain.CurrentDomain.BaseDirectory);
						iQuantidadeArquivoPendenteReducaoZ = RequisitoLIX.ConsultaEstoquesPendentes();
					}
					// Applies the same thresholds as the reduction check to the pending monthly
					// stock count read from the application folder.
					if (mArgs[0] == "ESTOQUES_PENDENTES_NO_FISCO")
					{
						int iQuantidadeArquivoPendenteEstoque = 0;
						var requisitoLIX = new EnvioEstoque_RequisitoLIX(System.AppDomain.CurrentDomain.BaseDirectory);
						iQuantidadeArquivoPendenteEstoque = requisitoLIX.ConsultaEstoquesPendentes();
						String sMesagem = "";
						if (iQuantidadeArquivoPendenteEstoque > 0)
						{
							if (iQuantidadeArquivoPendenteEstoque < 5)
							{
								sMesagem =
											"HÁ " + iQuantidadeArquivoPendenteEstoque +
											" ARQUIVOS COM INFORMAÇÕES DO ESTOQUE MENSAL DO ESTABELECIMENTO PENDENTES DE TRANSMISSÃO AO FISCO. " +
											"O CONTRIBUINTE PODE TRANSMITIR OS ARQUIVOS PELO MENU FISCAL POR MEIO DO COMANDO " +
											"„TRANSMITIR ARQUIVOS COM INFORMAÇÕES DO ESTOQUE MENSAL DO ESTABELECIMENTO.";
							}
							else if (iQuantidadeArquivoPendenteEstoque >= 5 && iQuantidadeArquivoPendenteEstoque <= 8)
							{
								sMesagem =
											"HÁ " + iQuantidadeArquivoPendenteEstoque +
											" ARQUIVOS COM INFORMAÇÕES DO ESTOQUE MENSAL DO ESTABELECIMENTO PENDENTES DE TRANSMISSÃO AO FISCO. " +
											"O CONTRIBUINTE PODE TRANSMITIR OS ARQUIVOS PELO MENU FISCAL POR MEIO DO COMANDO " +
											",TRANSMITIR ARQUIVOS COM INFORMAÇÕES DO ESTOQUE MENSAL DO ESTABELECIMENTO." +
											" VERIFIQUE COM O FORNECEDOR DO PROGRAMA A SOLUÇÃO DA PENDÊNCIA.";
							}
							else if (iQuantidadeArquivoPendenteEstoque == 9)
							{
								sMesagem =
											"HÁ " + iQuantidadeArquivoPendenteEstoque +
											" ARQUIVOS COM INFORMAÇÕES DO ESTOQUE MENSAL DO ESTABELECIMENTO PENDENTES DE TRANSMISSÃO AO FISCO. " +
											"O CONTRIBUINTE PODE TRANSMITIR OS ARQUIVOS PELO MENU FISCAL POR MEIO DO COMANDO" +
											" ,TRANSMITIR ARQUIVOS COM INFORMAÇÕES DO ESTOQUE MENSAL DO ESTABELECIMENTO." +
											" A PARTIR DA 10ª TRANSMISSÃO PENDENTE, O SEU PROGRAMA SERÁ BLOQUEADO E SOMENTE SERÁ LIBERADO" +
											" APÓS TODAS AS TRANSMISSÕES SEREM REALIZADAS. VERIFIQUE URGENTEMENTE COM O FORNECEDOR DO PROGRAMA A SOLUÇÃO DA PENDÊNCIA.";
							}
							else if (iQuantidadeArquivoPendenteEstoque > 9)
							{
								sMesagem = "SISTEMA BLOQUEADO POR PENDENCIA NO ENVIO DO ESTOQUE AO FISCO.";
							}
							MessageBox.Show(sMesagem.ToString(), "Atenção!", MessageBoxButton.OK, MessageBoxImage.Exclamation);
						}
					}


					// Uses Show instead of ShowDialog, so Application_Startup returns without
					// waiting for this window.
					if (mArgs[0] == "CONSULTA")
					{
						ConsultaProtocolo OConsultaProtocolo = new ConsultaProtocolo(mArgs[1], mArgs[2]);
						OConsultaProtocolo.Show();
					}
				}
			}
			else
			{
				// Reached only when no arguments were given.
				MessageBox.Show("Versão : " + VersoesSistema.Version, "Versão do sitema", MessageBoxButton.OK, MessageBoxImage.Information);

				System.Windows.Application.Current.Shutdown(); //Sem esta linha, o windows não finaliza a task do aplicativo. 
			}
		}
	}
}
