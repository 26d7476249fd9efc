using System;

namespace JR_Download_WPF.Dominio
{
    /// <summary>
    /// A row of the window's log: when a step began and its description.
    /// </summary>
    public class EventoLog
    {
        public EventoLog(string descricao)
        {
            Hora = DateTime.Now.ToString("HH:mm:ss");
            Descricao = descricao;
        }

        public string Hora { get; private set; }
        public string Descricao { get; private set; }
    }
}
