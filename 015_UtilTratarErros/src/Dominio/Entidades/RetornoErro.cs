/*
 * Exception that carries a numeric id, an alert flag and the local time at which it was
 * constructed.
 */
using System;

namespace UtilTratarErros.Dominio.Entidades
{
    public class RetornoErro : Exception
    {
        public int Id { get; private set; }
        public DateTime DataHora { get; private set; }
        public bool Alerta { get; private set; }
        public RetornoErro(string mensagem, int id = 0, bool alerta = false) : base(mensagem)
        {
            Id = id;
            Alerta = alerta;
            // Local time, taken once in the constructor and never updated.
            DataHora = DateTime.Now;
        }
    }
}
