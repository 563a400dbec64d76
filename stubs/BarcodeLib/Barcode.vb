' Stand-in for the BarcodeLib package (not served by the NuGet registry here): only the members
' that NFETaltatix calls. Real Code 128 (code sets B and C, start code, check symbol, stop),
' drawn with System.Drawing and saved as JPEG.

Public Enum TYPE
    CODE128B
    CODE128C
End Enum

Public Enum SaveTypes
    JPG
End Enum

Public Class Barcode

    ' Widths of bar, space, bar, space, bar, space for symbols 0 to 105, then the stop symbol.
    Private Shared ReadOnly Padroes As String() = (
        "212222 222122 222221 121223 121322 131222 122213 122312 132212 221213 " &
        "221312 231212 112232 122132 122231 113222 123122 123221 223211 221132 " &
        "221231 213212 223112 312131 311222 321122 321221 312212 322112 322211 " &
        "212123 212321 232121 111323 131123 131321 112313 132113 132311 211313 " &
        "231113 231311 112133 112331 132131 113123 113321 133121 313121 211331 " &
        "231131 213113 213311 213131 311123 311321 331121 312113 312311 332111 " &
        "314111 221411 431111 111224 111422 121124 121421 141122 141221 112214 " &
        "112412 122114 122411 142112 142211 241211 221114 413111 241112 134111 " &
        "111242 121142 121241 114212 124112 124211 411212 421112 421211 212141 " &
        "214121 412121 111143 111341 131141 114113 114311 411113 411311 113141 " &
        "114131 311141 411131 211412 211214 211232 2331112").Split(" "c)

    Private Const InicioB As Integer = 104
    Private Const InicioC As Integer = 105
    Private Const Parada As Integer = 106

    Private imagem As Image

    Public Sub New(ByVal dados As String, ByVal tipo As TYPE)
    End Sub

    ''' <summary>
    ''' Encodes dados and draws the bars on a white image of the given height and (at least) width.
    ''' </summary>
    Public Function Encode(ByVal tipo As TYPE, ByVal dados As String, ByVal largura As Integer, ByVal altura As Integer) As Image
        ' Whole pixels a module, at least one; the quiet zone gets only the pixels left over, and a
        ' symbol wider than asked widens the image.
        Dim modulos As String = Modulos128(Simbolos(tipo, dados))
        Dim escala As Integer = Math.Max(1, largura \ modulos.Length)
        Dim bmp As New Bitmap(Math.Max(largura, modulos.Length * escala), altura)
        Dim margem As Integer = (bmp.Width - modulos.Length * escala) \ 2
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.White)
            For i As Integer = 0 To modulos.Length - 1
                If modulos(i) = "1"c Then g.FillRectangle(Brushes.Black, margem + i * escala, 0, escala, altura)
            Next
        End Using
        imagem = bmp
        Return bmp
    End Function

    Public Sub SaveImage(ByVal caminho As String, ByVal formato As SaveTypes)
        If imagem Is Nothing Then Throw New Exception("Nenhuma imagem codificada para gravar.")
        Using arquivo As New FileStream(caminho, FileMode.Create)
            imagem.Save(arquivo, ImageFormat.Jpeg)
        End Using
    End Sub

    ' The symbol values: start code, data, check symbol, stop.
    Private Shared Function Simbolos(ByVal tipo As TYPE, ByVal dados As String) As List(Of Integer)
        If dados Is Nothing OrElse dados.Trim.Length = 0 Then Throw New Exception("Dados em branco: nada a codificar.")
        Dim valores As New List(Of Integer)
        If tipo = TYPE.CODE128C Then
            If dados.Length Mod 2 <> 0 OrElse Not dados.All(AddressOf Char.IsDigit) Then
                Throw New Exception("CODE128C codifica apenas um número par de dígitos: " & dados)
            End If
            valores.Add(InicioC)
            For i As Integer = 0 To dados.Length - 1 Step 2
                valores.Add(CInt(dados.Substring(i, 2)))
            Next
        Else
            valores.Add(InicioB)
            For Each c As Char In dados
                If AscW(c) < 32 OrElse AscW(c) > 127 Then Throw New Exception("Caractere inválido para CODE128B: " & c)
                valores.Add(AscW(c) - 32)
            Next
        End If
        Dim soma As Integer = valores(0)
        For i As Integer = 1 To valores.Count - 1
            soma += valores(i) * i
        Next
        valores.Add(soma Mod 103)
        valores.Add(Parada)
        Return valores
    End Function

    ' One character per module: 1 for a bar, 0 for a space; the quiet zone is left to Encode.
    Private Shared Function Modulos128(ByVal valores As List(Of Integer)) As String
        Dim sb As New Text.StringBuilder
        For Each v As Integer In valores
            Dim padrao As String = Padroes(v)
            For i As Integer = 0 To padrao.Length - 1
                sb.Append(If(i Mod 2 = 0, "1"c, "0"c), CInt(padrao(i).ToString))
            Next
        Next
        Return sb.ToString
    End Function
End Class
