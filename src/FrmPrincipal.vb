' Signs XML documents with the certificate held in ocertificadoGlobal and stores XML text against
' a notafiscal row. Each signing method creates its own AssinaturaDigitalClass and asks it to sign
' a named element: infNFe, infEvento or infInut. It then reads vResultado, where any nonzero value
' means failure and vResultadoString is shown to the user. Exceptions are caught and turned into
' False, so callers only branch on the Boolean result.
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports System.Drawing.Printing
Imports System.Environment
Imports NFETaltatix.WSFuncoes 'importa metodos. 
Imports BarcodeLib.Barcode

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class FrmPrincipal
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' After signing, the text in XmlNFe is parsed again and saved as NomeArquivo under the startup
    ''' folder's NFE\ENVIO\ASSINA subfolder. It is ByRef, so the caller's variable is passed
    ''' straight to Assinar.
    ''' </summary>
    Private Function ASSINARNFE(ByRef XmlNFe As String, ByVal NomeArquivo As String) As Boolean

        Try

            Dim AssinOOCX As New AssinaturaDigitalClass
            Dim doc As New XmlDocument
            Dim PastaEnvio As String

            AssinOOCX.Assinar(XmlNFe, "infNFe", ocertificadoGlobal) 'O certificado está na Module1

            If AssinOOCX.vResultado <> 0 Then
                MessageBox.Show(AssinOOCX.vResultadoString, "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            Else
                'Carrega o XML Assinado
                doc.LoadXml(XmlNFe)

                ' The subfolder must already exist, or Save throws and the Catch returns False
                ' after a message.
                PastaEnvio = Application.StartupPath.ToUpper + "\NFE\ENVIO\ASSINA\" + NomeArquivo
                doc.Save(PastaEnvio)
                Return True
            End If

        Catch ex As Exception

            MsgBox("Erro ao assinar Nfe. Detalhes: " & ex.Message)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' With Cancelamento True the infEvento element is signed through Assinar, otherwise through
    ''' Assinarporaquivo; both report failure the same way.
    ''' </summary>
    Private Function AssinarEventos(ByRef arquivo As String, Optional ByVal Cancelamento As Boolean = False) As Boolean

        Try
            Dim Assin As New AssinaturaDigitalClass

            If Cancelamento Then
                Assin.Assinar(arquivo, "infEvento", ocertificadoGlobal)
            Else
                Assin.Assinarporaquivo(arquivo, "infEvento", ocertificadoGlobal)
            End If

            If Assin.vResultado <> 0 Then
                MessageBox.Show(Assin.vResultadoString, "Erro na Assinatura:", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            Else
                Return True
            End If

        Catch ex As Exception

            MsgBox("Erro ao assinar Eventos. Detalhes: " & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Behaves like AssinarEventos with Cancelamento left False.
    ''' </summary>
    Private Function AssinarEventocarta(ByRef arquivo As String) As Boolean

        Try
            Dim Assin As New AssinaturaDigitalClass

            Assin.Assinarporaquivo(arquivo, "infEvento", ocertificadoGlobal)

            If Assin.vResultado <> 0 Then
                MessageBox.Show(Assin.vResultadoString, "Erro na Assinatura:", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            Else
                Return True
            End If

        Catch ex As Exception

            MsgBox("Erro ao assinar Eventos. Detalhes: " & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Unlike the other signing methods, an exception here returns False without showing any
    ''' message.
    ''' </summary>
    Private Function ASSINAR_INUTILIZACAO(ByVal CaminhoDoArquivo As String) As Boolean

        Try
            Dim AssinOOCX As New AssinaturaDigitalClass


            AssinOOCX.Assinarporaquivo(CaminhoDoArquivo, "infInut", ocertificadoGlobal) 'O certificado está na Module1

            If AssinOOCX.vResultado <> 0 Then
                MessageBox.Show(AssinOOCX.vResultadoString, "Erro na Assinatura:", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            Else
                Return True

            End If

        Catch ex As Exception

            Return False
        End Try

    End Function
    ''' <summary>
    ''' A non-numeric idnota returns Nothing before any update runs. Single quotes in xml1 are
    ''' doubled so the text stays inside its SQL string literal; for example, O'x becomes O''x.
    ''' </summary>
    Public Function atualizaxml1(ByVal xml1 As String, ByVal idnota As String)
        Dim idNumero As Long
        If Not Long.TryParse(idnota, idNumero) Then Return Nothing
        abreConexao_executa("update notafiscal set xml1 = '" & Replace(xml1, "'", "''") & "' where idnota = " & idNumero)
    End Function


End Class
