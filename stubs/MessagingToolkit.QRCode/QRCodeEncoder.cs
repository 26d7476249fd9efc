// Stand-in for MessagingToolkit.QRCode's QRCodeEncoder (the library is not served): only the members
// 014_GALNEVO calls (new QRCodeEncoder(), Encode(text) -> Bitmap); QRCoder makes the symbol.
using System.Drawing;
using QRCoder;

namespace MessagingToolkit.QRCode.Codec
{
    public class QRCodeEncoder
    {
        // Pixels per module and error correction the library uses unless told otherwise.
        private const int Escala = 4;

        public Bitmap Encode(string content)
        {
            using (var gerador = new QRCodeGenerator())
            using (var dados = gerador.CreateQrCode(content ?? "", QRCodeGenerator.ECCLevel.M))
            using (var qr = new QRCoder.QRCode(dados))
                return qr.GetGraphic(Escala, Color.Black, Color.White, true);
        }
    }
}
