using JRUtilitariosDeInstalacao.Apresentacao;
using JRUtilitariosDeInstalacao.Dominio.Abstratas;
using JRUtilitariosDeInstalacao.Dominio.Constantes;
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Dominio.Interfaces;
using IntegracaoGSNAPI.Dominio.Entidades;
using Compartilhado.Util;
using System.Windows;

namespace JRGerenciadorDeProgramas
{
    /// <summary>
    /// Interaction logic for App.xaml
    /// </summary>
    public partial class App : Application
    {
    }
}
