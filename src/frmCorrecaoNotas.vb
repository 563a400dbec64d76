' Lists NF-e notes whose situation is 'N' so the user can mark one, asks for its 44-character
' access key, and queries the tax authority web service with that key. When the response carries a
' protocol number, correcao writes the barcode and the protocol XML, marks the note 'S' with its
' number, key and protocol, and advances the series counter. Otherwise the note stays 'N' and the
' returned reason is saved. The grid rows added in the Load handler supply the note id that the
' button handler reads from column 1.
Imports System.Xml

Public Class frmCorrecaoNotas

  Private Sub btncorrigir_Click(sender As Object, e As EventArgs) Handles btncorrigir.Click
    Dim chave As String
    Dim idnota As Integer = 0
    Dim row As DataGridViewRow
    For Each row In dgvnfe.Rows
      ' Column 0 holds the checkbox value (1 = marked). The first marked row wins, and Exit For
      ' stops the search there.
      If row.Cells(0).Value = 1 Then
        idnota = row.Cells(1).Value
        Exit For
      End If
    Next

    If idnota > 0 Then
      chave = InputBox("Digite a chave  da Nfe", "Chave Nfe", "")
      ' The key must be exactly 44 characters after trimming. Any other length is rejected before
      ' the database or the web service is touched.
      If chave.Trim.Length = "44" Then
        correcao(idnota, chave.Trim)
      Else
        MsgBox("Chave inválida")
      End If
    Else
      MsgBox("Nenhuma Nfe Selecionada")
    End If

  End Sub

  Public Function correcao(idnota As Integer, chave As String) As Boolean
    Dim XmlEnvio As New XmlDocument
    Dim s As New DataSet
    Try

      Dim XmlResp As XmlDocument
      Dim xmlStr, protocolo, serie, nomearquivo As String
      Dim numnfe As Integer
      Banco("select idnota, serie, nomearquivo from notafiscal where idnota=" & idnota, s)
      serie = s.Tables(0).Rows(0)("serie")
      nomearquivo = s.Tables(0).Rows(0)("nomearquivo")
      ' In the standard 44-digit NF-e key layout, positions 26 to 34 hold the nine-digit note
      ' number. For example, "000001234" converts to the Integer 1234.
      numnfe = Mid(chave, 26, 9)

      'verifica se a serie e o nome do arquivo esta preenchido e se retornou registro
      If serie.Trim.Length > 0 And nomearquivo.Trim.Length > 0 Then
        If s.Tables(0).Rows.Count > 0 Then
          ' Builds a status query (consSitNFe, version 4.00) for the given key, in the environment
          ' from TipoDoAmbiente. The service object gets the same environment on the next lines.
          xmlStr = "<consSitNFe xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/nfe" & Chr(34) & " versao=" & Chr(34) & "4.00" & Chr(34) & ">"
          xmlStr &= "<tpAmb>" & TipoDoAmbiente & "</tpAmb>"
          xmlStr &= "<xServ>CONSULTAR</xServ>"
          xmlStr &= "<chNFe>" & chave & "</chNFe>"
          xmlStr &= "</consSitNFe>"

          XmlEnvio.LoadXml(xmlStr)
          ws.ambiente = TipoDoAmbiente
          XmlResp = ws.ConsultaProtocolo(XmlEnvio)
          ' A nProt element in the response is treated as success. Without it, the xMotivo text is
          ' stored and shown instead.
          If XmlResp.GetElementsByTagName("nProt").Count > 0 Then
            'grava protocolo do xml
            protocolo = XmlResp.GetElementsByTagName("nProt").Item(0).InnerText
            'Gera o proprio codigo de barras
            GERACODIGODEBARRAS(chave, nomearquivo)
            ' The barcode is generated first, then the XML file is written with the protocol
            ' response embedded.
            FrmPrincipal.GERAXMLCOMPROTOCOLO(nomearquivo, XmlResp.OuterXml)
            'atualiza situacao do registro para S
            If abreConexao_executa("update notafiscal set situacao='S', numnfe=" & numnfe & ", chave ='" & chave.Replace("'", "''") & "', protocolo='" & protocolo.Replace("'", "''") & "',informacoes='', datan = getdate(), recibo='1'  where idnota= " & idnota) = True Then
              'atualizar o apartir de atribuir nota fiscal caso ela nao tenha sido atribuida
              Banco("select numnfe from numnfe where serie = " & serie, s)
              If s.Tables(0).Rows.Count > 0 Then
                ' The series counter is advanced only when its stored value equals this note's
                ' number. For example, stored 1234 with numnfe 1234 becomes 1235. Any other value
                ' leaves the counter unchanged and asks for manual correction.
                If s.Tables(0).Rows(0)(0) = numnfe Then
                  If abreConexao_executa("update numnfe set numnfe = " & numnfe + 1 & " where serie= '" & serie & "'") = False Then
                    MsgBox("Será necessário corrigir manualmente o Numero Nfe.")
                  End If
                Else
                  MsgBox("Será necessário corrigir manualmente o Numero Nfe.")
                End If
              End If
            Else
              MsgBox("Erro ao atualizar registro de confirmação Nfe. Execute a função corigir")
            End If
          Else
            'atualiza situacao do registro para N
            abreConexao_executa("update notafiscal set situacao ='N', informacoes ='" & XmlResp.GetElementsByTagName("xMotivo").Item(0).InnerText.Replace("'", "''") & "' where idnota = " & idnota)
            MsgBox("Não foi possível corrigir Nota. " & vbCrLf & "Motivo: " & XmlResp.GetElementsByTagName("xMotivo").Item(0).InnerText)

          End If
        End If
      Else
        If serie.Trim.Length = 0 Then
          MsgBox("Serie da Nfe invalida")
        End If
        If nomearquivo.Trim.Length = 0 Then
          MsgBox("Nenhum arquivo XML relacionado com a NFE")
        End If

      End If

    Catch ex As Exception
      MsgBox("Erro ao realizar consulta da nota. Detalhes: " & ex.Message)
    End Try
  End Function

  Private Sub frmCorrecaoNotas_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    Dim s As New DataSet
    Try
      ' Only notes with situacao 'N' are listed. A successful correction sets 'S', so that note
      ' drops out on the next load.
      Banco("select a.idnota, c.codigo, c.nome, b.mtfisc from notafiscal a inner join compra b on (a.idnota=b.idnotafiscal) inner join clientes c on (b.mtforn = c.codigo) where a.situacao = 'N' ", s)

      For Each dr As DataRow In s.Tables(0).Rows
        ' The first value fills the checkbox column unchecked (0), and idnota lands in column 1,
        ' where btncorrigir_Click reads it.
        dgvnfe.Rows.Add(0, dr("idnota"), dr("codigo"), dr("nome"), dr("mtfisc"))
      Next
    Catch ex As Exception
      MsgBox(ex.Message)
    End Try

  End Sub

  Private Sub dgvnfe_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvnfe.CellClick
    ' A click on a column header is on no row: it checks nothing (with an empty list there is no current row).
    If e.RowIndex < 0 Then Exit Sub
    ' Every row's column 0 is cleared before the clicked cell is set, so at most one row stays
    ' marked.
    Dim col As DataGridViewColumn = dgvnfe.Columns(e.ColumnIndex)
    If TypeOf col Is DataGridViewCheckBoxColumn Then
      Dim row As DataGridViewRow
      For Each row In dgvnfe.Rows
        row.Cells(0).Value = 0
      Next
      If dgvnfe.CurrentRow.Cells(e.ColumnIndex).Value = 0 Then
        dgvnfe.CurrentRow.Cells(e.ColumnIndex).Value = 1
      Else
        dgvnfe.CurrentRow.Cells(e.ColumnIndex).Value = 0
      End If
    End If
  End Sub
End Class
