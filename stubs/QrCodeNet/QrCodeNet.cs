// Stand-in for QrCode.Net (Gma.QrCodeNet.Encoding; the library is not served): only the members
// 014_GALNEVO calls -- QrEncoder(level).Encode(text).Matrix, and GraphicsRenderer(FixedModuleSize,
// dark, light).WriteToStream(matrix, format, stream). QRCoder computes the symbol.
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using QRCoder;

namespace Gma.QrCodeNet.Encoding
{
    public enum ErrorCorrectionLevel { L, M, Q, H }

    /// <summary>The symbol's modules, without quiet zone; true is dark.</summary>
    public class BitMatrix
    {
        private readonly List<BitArray> _linhas;
        internal BitMatrix(List<BitArray> linhas) { _linhas = linhas; }
        public int Width => _linhas.Count;
        public bool this[int x, int y] => _linhas[y][x];
    }

    public class QrCode
    {
        internal QrCode(BitMatrix matrix) { Matrix = matrix; }
        public BitMatrix Matrix { get; }
    }

    public class QrEncoder
    {
        private readonly ErrorCorrectionLevel _nivel;
        public QrEncoder(ErrorCorrectionLevel errorCorrectionLevel) { _nivel = errorCorrectionLevel; }

        public QrCode Encode(string content)
        {
            var nivel = _nivel == ErrorCorrectionLevel.L ? QRCodeGenerator.ECCLevel.L
                : _nivel == ErrorCorrectionLevel.M ? QRCodeGenerator.ECCLevel.M
                : _nivel == ErrorCorrectionLevel.Q ? QRCodeGenerator.ECCLevel.Q : QRCodeGenerator.ECCLevel.H;
            using (var gerador = new QRCodeGenerator())
            using (var dados = gerador.CreateQrCode(content ?? "", nivel))
            {
                // QRCoder's matrix carries a 4-module quiet zone on each side: take it off.
                const int margem = 4;
                var linhas = new List<BitArray>();
                int n = dados.ModuleMatrix.Count - 2 * margem;
                for (int y = 0; y < n; y++)
                {
                    var linha = new BitArray(n);
                    for (int x = 0; x < n; x++) linha[x] = dados.ModuleMatrix[y + margem][x + margem];
                    linhas.Add(linha);
                }
                return new QrCode(new BitMatrix(linhas));
            }
        }
    }
}

namespace Gma.QrCodeNet.Encoding.Windows.Render
{
    public enum QuietZoneModules { Zero = 0, Two = 2, Four = 4 }

    public class FixedModuleSize
    {
        public FixedModuleSize(int moduleSize, QuietZoneModules quietZoneModules)
        {
            ModuleSize = moduleSize;
            QuietZoneModules = quietZoneModules;
        }
        public int ModuleSize { get; }
        public QuietZoneModules QuietZoneModules { get; }
    }

    public class GraphicsRenderer
    {
        private readonly FixedModuleSize _tamanho;
        private readonly Brush _escuro, _claro;

        public GraphicsRenderer(FixedModuleSize fixedModuleSize, Brush darkBrush, Brush lightBrush)
        {
            _tamanho = fixedModuleSize;
            _escuro = darkBrush;
            _claro = lightBrush;
        }

        public void WriteToStream(BitMatrix matrix, ImageFormat imageFormat, Stream stream)
        {
            int m = _tamanho.ModuleSize, q = (int)_tamanho.QuietZoneModules;
            int lado = (matrix.Width + 2 * q) * m;
            using (var bmp = new Bitmap(lado, lado))
            {
                using (var g = Graphics.FromImage(bmp))
                {
                    g.FillRectangle(_claro, 0, 0, lado, lado);
                    for (int y = 0; y < matrix.Width; y++)
                        for (int x = 0; x < matrix.Width; x++)
                            if (matrix[x, y]) g.FillRectangle(_escuro, (x + q) * m, (y + q) * m, m, m);
                }
                bmp.Save(stream, imageFormat);
            }
        }
    }
}
