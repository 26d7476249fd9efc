/*
 * Pairs a vertical and a horizontal Posicao, both in twips, to mark a point; Clonar copies both so
 * the copy moves independently.
 */
namespace JR_EtiquetaPersonalizada.Dominio.Entidades
{
    public class EtiquetaPosicao
    {
        public Posicao Vertical { get; private set; } = new Posicao();
        public Posicao Horizontal { get; private set; } = new Posicao();

        public EtiquetaPosicao()
        {

        }

        /// <summary>
        /// Vertical comes first, matching callers that pass the height sum before the width sum.
        /// </summary>
        public EtiquetaPosicao(int vertical, int horizontal)
        {
            Vertical = new Posicao(vertical);
            Horizontal = new Posicao(horizontal);
        }

        public EtiquetaPosicao Clonar()
        {
            var clone = (EtiquetaPosicao)MemberwiseClone();

            clone.Vertical = this.Vertical.Clonar();
            clone.Horizontal = this.Horizontal.Clonar();

            return clone;
        }
    }
}
