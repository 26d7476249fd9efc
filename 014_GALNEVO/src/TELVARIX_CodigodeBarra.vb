Imports System.Collections.Generic
Imports ZXing
Imports ZXing.OneD

''' <summary>
''' Barcode image of a document key for the printed documents (DAMDFE, CC-e): Code 128 subset C
''' (digits in pairs), BarWidth pixels per module, no margin. ZXing.Net computes the bars.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class TELVARIX_CodigodeBarra

    Public Enum BCEncoding
        Code128C = 1
    End Enum

    Private ReadOnly _Codificacao As BCEncoding
    Private ReadOnly _ExibeTexto As Boolean

    ''' <summary>Width of the narrowest bar, in pixels.</summary>
    Public Property BarWidth As Integer = 1
    ''' <summary>Height of the bars, in pixels.</summary>
    Public Property BarHeight As Integer = 50

    ''' <param name="ExibeTexto">True writes the digits under the bars.</param>
    Public Sub New(ByVal Codificacao As BCEncoding, ByVal ExibeTexto As Boolean)
        _Codificacao = Codificacao
        _ExibeTexto = ExibeTexto
    End Sub

    ''' <summary>
    ''' Draws the code of Texto (an even number of digits for subset C).
    ''' </summary>
    Public Function DrawBarCode(ByVal Texto As String) As Image
        Dim opcoes As New Dictionary(Of EncodeHintType, Object)
        opcoes(EncodeHintType.MARGIN) = 0
        opcoes(EncodeHintType.CODE128_FORCE_CODESET_B) = False
        Dim barras As Common.BitMatrix = New Code128Writer().encode(Texto, BarcodeFormat.CODE_128, 0, 0, opcoes)

        Dim altTexto As Integer = If(_ExibeTexto, 14, 0)
        Dim bmp As New Bitmap(barras.Width * BarWidth, BarHeight + altTexto)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.White)
            For x As Integer = 0 To barras.Width - 1
                If barras(x, 0) Then g.FillRectangle(Brushes.Black, x * BarWidth, 0, BarWidth, BarHeight)
            Next
            If _ExibeTexto Then
                Using f As New Font("Arial", 8)
                    Dim centro As New StringFormat With {.Alignment = StringAlignment.Center}
                    g.DrawString(Texto, f, Brushes.Black, New RectangleF(0, BarHeight, bmp.Width, altTexto), centro)
                End Using
            End If
        End Using
        Return bmp
    End Function
End Class
