' Each extension overload takes a System.Drawing Brush, Pen or Image where PDFsharp wants its own
' type, builds a new PDFsharp object on every call and passes all other arguments through
' unchanged. Nothing is cached or shared between calls. Because these are extension methods with
' different parameter types, VB selects them only when the caller passes a System.Drawing object;
' calls that pass an XBrush or XPen still go straight to PDFsharp.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports PdfSharp.Drawing
Imports PdfSharp.Drawing.Layout

''' <summary>
''' Lets the PDF classes (DAMDFE, NFC-e, CC-e) draw on PDFsharp's XGraphics and XTextFormatter with
''' the System.Drawing brushes, pens and images they hold: each call turns them into XBrush, XPen
''' and XImage and hands on to PDFsharp's own member.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Friend Module DesenhoPDF

    ''' <summary>
    ''' Only a SolidBrush keeps its colour, alpha included through ToArgb. Any other brush, such as
    ''' a hatch or gradient, is drawn in black.
    ''' </summary>
    Friend Function ParaXBrush(ByVal b As Brush) As XBrush
        Dim cor As Color = Color.Black
        If TypeOf b Is SolidBrush Then cor = DirectCast(b, SolidBrush).Color
        Return New XSolidBrush(XColor.FromArgb(cor.ToArgb()))
    End Function

    ''' <summary>
    ''' Only the colour and width are carried over. The width is used as a number in PDFsharp's
    ''' units, and dash style, caps and joins are dropped.
    ''' </summary>
    Friend Function ParaXPen(ByVal p As Pen) As XPen
        Return New XPen(XColor.FromArgb(p.Color.ToArgb()), p.Width)
    End Function

    ''' <summary>
    ''' The image goes to PDFsharp as PNG.
    ''' </summary>
    Friend Function ParaXImage(ByVal img As Image) As XImage
        Dim ms As New MemoryStream
        img.Save(ms, Imaging.ImageFormat.Png)
        ' Save leaves the stream at its end, so it is rewound before FromStream reads it.
        ms.Position = 0
        Return XImage.FromStream(ms)
    End Function

    ''' <summary>
    ''' The Brush parameter is what makes VB pick this overload instead of XTextFormatter's own
    ''' XBrush overload.
    ''' </summary>
    <Extension()>
    Public Sub DrawString(ByVal tf As XTextFormatter, ByVal texto As String, ByVal fonte As XFont, ByVal pincel As Brush, ByVal area As XRect, ByVal formato As XStringFormat)
        tf.DrawString(texto, fonte, ParaXBrush(pincel), area, formato)
    End Sub

    <Extension()>
    Public Sub DrawString(ByVal g As XGraphics, ByVal texto As String, ByVal fonte As XFont, ByVal pincel As Brush, ByVal x As Double, ByVal y As Double)
        g.DrawString(texto, fonte, ParaXBrush(pincel), x, y)
    End Sub

    <Extension()>
    Public Sub DrawString(ByVal g As XGraphics, ByVal texto As String, ByVal fonte As XFont, ByVal pincel As Brush, ByVal area As XRect, ByVal formato As XStringFormat)
        g.DrawString(texto, fonte, ParaXBrush(pincel), area, formato)
    End Sub

    ''' <summary>
    ''' Only the pen is converted; the coordinates pass unchanged.
    ''' </summary>
    <Extension()>
    Public Sub DrawLine(ByVal g As XGraphics, ByVal caneta As Pen, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double)
        g.DrawLine(ParaXPen(caneta), x1, y1, x2, y2)
    End Sub

    <Extension()>
    Public Sub DrawRectangle(ByVal g As XGraphics, ByVal caneta As Pen, ByVal x As Double, ByVal y As Double, ByVal largura As Double, ByVal altura As Double)
        g.DrawRectangle(ParaXPen(caneta), x, y, largura, altura)
    End Sub

    <Extension()>
    Public Sub DrawRectangle(ByVal g As XGraphics, ByVal caneta As Pen, ByVal area As XRect)
        g.DrawRectangle(ParaXPen(caneta), area)
    End Sub

    ''' <summary>
    ''' The fill is already an XBrush, so only the outline pen goes through ParaXPen.
    ''' </summary>
    <Extension()>
    Public Sub DrawRectangle(ByVal g As XGraphics, ByVal caneta As Pen, ByVal pincel As XBrush, ByVal area As XRect)
        g.DrawRectangle(ParaXPen(caneta), pincel, area)
    End Sub

    <Extension()>
    Public Sub DrawImage(ByVal g As XGraphics, ByVal img As Image, ByVal x As Double, ByVal y As Double, ByVal largura As Double, ByVal altura As Double)
        ' The image is re-encoded as PNG on every call, so drawing the same logo twice encodes it
        ' twice.
        g.DrawImage(ParaXImage(img), x, y, largura, altura)
    End Sub

End Module
