Imports System.IO
Imports PdfSharp.Fonts

''' <summary>
''' Fonts for PDFsharp where Windows GDI is absent (Mono on Linux): PDFsharp's own lookup reads the
''' font bytes through GDI, so there it is handed the Liberation fonts (metric twins of Arial, Arial
''' Narrow, Times New Roman and Courier New; Debian package fonts-liberation). On Windows PDFsharp
''' keeps its own lookup. The PDF classes call Registra before their first XFont.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Friend Class FontesPDF
    Implements IFontResolver

    Private Shared ReadOnly Pastas As String() = {"/usr/share/fonts/truetype/liberation", "/usr/share/fonts/truetype/liberation2"}

    Friend Shared Sub Registra()
        If Environment.OSVersion.Platform <> PlatformID.Unix Then Return
        SyncLock Pastas
            If GlobalFontSettings.FontResolver Is Nothing Then GlobalFontSettings.FontResolver = New FontesPDF
        End SyncLock
    End Sub

    Public Function ResolveTypeface(ByVal familyName As String, ByVal isBold As Boolean, ByVal isItalic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
        Dim Base As String = "LiberationSans"
        Select Case familyName.ToLowerInvariant()
            Case "times new roman" : Base = "LiberationSerif"
            Case "courier new" : Base = "LiberationMono"
            Case "arial narrow" : Base = "LiberationSansNarrow"
        End Select
        Return New FontResolverInfo(Base & "-" & If(isBold, If(isItalic, "BoldItalic", "Bold"), If(isItalic, "Italic", "Regular")))
    End Function

    Public Function GetFont(ByVal faceName As String) As Byte() Implements IFontResolver.GetFont
        For Each Pasta As String In Pastas
            Dim Arquivo As String = Path.Combine(Pasta, faceName & ".ttf")
            If File.Exists(Arquivo) Then Return File.ReadAllBytes(Arquivo)
        Next
        Return Nothing
    End Function
End Class
