/*
 * One step of a utility run: a description, a percentage and an unstarted task. ExecutarEtapa
 * starts and waits for the task, records any failure and marks the step done.
 */
using Compartilhado.Util;
using System;
using System.Threading.Tasks;

namespace JRUtilitariosDeInstalacao.Dominio.Entidades
{
    public class EtapaUtilitario
    {
        /// <summary>
        /// The last argument sets EtapaDeDownload, which makes the step report live download
        /// progress and wait with no time limit.
        /// </summary>
        public EtapaUtilitario(string texto, double percentualConcluido, Task task, bool ehParaExibirMensagem = false)
        {
            this.Descricao = texto;
            this.Porcentagem = percentualConcluido;
            this.Tarefa = task;
            this.EtapaDeDownload = ehParaExibirMensagem;
            this.Pendente = true;
        }

        public string Descricao { get; set; }

        public double Porcentagem { get; set; }

        public Task Tarefa { get; private set; }

        public bool Pendente { get; private set; }

        public bool EtapaDeDownload { get; private set; }

        public Exception Erro { get; private set; }

        public void ExecutarEtapa()
        {
            try
            {
                if (Tarefa != null)
                {
                    Tarefa.Start();

                    // Other steps wait at most 15 minutes. On timeout no error is recorded, and
                    // the step still stops being pending.
                    if (EtapaDeDownload)
                        Tarefa.Wait();
                    else Tarefa.Wait(TimeSpan.FromMinutes(15));
                }
            }
            catch (Exception e)
            {
                this.Erro = e.InnerException == null ? e : e.InnerException;
                CompartilhadoUtilTratarErros.TratarErro(this.Erro);
            }
            finally
            {
                this.Pendente = false;
            }
        }
    }
}
