/*
 * Holds a backup's source disk, its primary and secondary destinations, the folder of the crypto
 * file and a list of scheduled times that is read by 1-based position. Both constructors start the
 * schedule with the single time 17:00.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace JRUtilitariosDeInstalacao.Subdominio.JRBackup.Dominio.Entidades
{
    public class ConfiguracaoBackupJR
    {
        private List<string> _horasAgendadas;
        public ConfiguracaoBackupJR()
        {
            DiscoOrigem = @"C:\";
            DestinhoPrincipal = @"C:\";
            DestinoSecundario = "";
            CaminhoDoCripto = @"C:\RALTERO\";
            _horasAgendadas = new List<string> { "17:00" };
        }

        public ConfiguracaoBackupJR(string discoOrigem, string destinhoPrincipal, string destinoSecundario, string caminhoDoCripto)
        {
            DiscoOrigem = discoOrigem;
            DestinhoPrincipal = destinhoPrincipal;
            DestinoSecundario = destinoSecundario;
            CaminhoDoCripto = caminhoDoCripto;
            _horasAgendadas = new List<string> { "17:00" };
        }

        public string DiscoOrigem { get; private set; }
        public string DestinhoPrincipal { get; private set; }
        public string DestinoSecundario { get;  private set; }
        public string CaminhoDoCripto { get; private set; }

        /// <summary>
        /// Replaces the whole schedule with the caller's list and keeps that same reference, so a
        /// null list makes ObterHoraAgendada throw.
        /// </summary>
        public void AdicionarHoraAgendada(List<string> agenda)
        {
            _horasAgendadas = agenda;
        }

        public string ObterHoraAgendada(int ordem)
        {
            string hora = ":";
            // Valid positions run from 1 to the list's count. With the default schedule, ordem 1
            // returns "17:00", while 0 or 2 return the placeholder ":".
            if (ordem > 0 && !(ordem > _horasAgendadas.Count())) hora = _horasAgendadas[ordem - 1];

            return hora;
        }
    }
}
