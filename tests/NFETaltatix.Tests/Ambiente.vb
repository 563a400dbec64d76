Imports System.Threading

''' <summary>
''' The host the program expects, as stubs/iniciar.sh lays it out: the install folder (here the
''' test host's folder, upper-cased as the program does), the SQL Server and SEFAZ stand-ins, the
''' test certificate, and one UI thread that runs the program's forms and answers its dialogs.
''' </summary>
Public Module Ambiente

    Public Const PortaBanco As Integer = 14331
    Public Const PortaSefaz As Integer = 18081

    Public ReadOnly Property Pasta As String = Application.StartupPath.ToUpper()
    Public ReadOnly Property Raiz As String = AcharRaiz()

    ''' <summary>Texts of the message boxes shown so far.</summary>
    Private ReadOnly Mensagens As New List(Of String)
    ''' <summary>The answer a message box gets: never Yes, since Yes to "encerrar" ends the process.</summary>
    Public RespostaMsg As DialogResult = DialogResult.No
    ''' <summary>Answers any other modal form the program opens (Nothing: closed with Cancel).</summary>
    Public AoAbrir As Action(Of Form)

    Private ancora As Form
    Private tratados As New HashSet(Of Form)
    Private iniciado As Boolean

    Public Sub Iniciar()
        If iniciado Then Return
        Bash(". stubs/ambiente.sh && rm -rf ""$1/NFE"" ""$1/BANCO"" && preparar_pasta ""$1"" && " &
             "iniciar_banco ""$1"" " & PortaBanco & " stubs/dados.sql && iniciar_sefaz ""$1"" " & PortaSefaz, Pasta)
        Environment.CurrentDirectory = Pasta
        File.Copy(Path.Combine(Pasta, "TALTATIX.UDL"), Path.Combine(Path.GetDirectoryName(GetType(FrmPrincipal).Assembly.Location), "TALTATIX.UDL"), True)
        For Each p In GetType(Global.NFETaltatix.My.MySettings).GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.DeclaredOnly)
            Global.NFETaltatix.My.MySettings.Default(p.Name) = "http://localhost:" & PortaSefaz & "/" & p.Name
        Next
        Dim pronto As New ManualResetEvent(False)
        Dim t As New Thread(Sub()
                                ancora = New Form With {.ShowInTaskbar = False}
                                Dim h = ancora.Handle
                                Dim relogio As New System.Windows.Forms.Timer With {.Interval = 100, .Enabled = True}
                                AddHandler relogio.Tick, AddressOf Responder
                                pronto.Set()
                                Application.Run()
                            End Sub)
        t.SetApartmentState(ApartmentState.STA)
        t.IsBackground = True
        t.Start()
        pronto.WaitOne()
        iniciado = True
        Ui(Sub() Principal.Show())
        NotaAutorizada()
    End Sub

    ''' <summary>The main form's default instance, as the program reaches it.</summary>
    Public ReadOnly Property Principal As FrmPrincipal
        Get
            Return Ui(Function() Global.NFETaltatix.My.MyProject.Forms.FrmPrincipal)
        End Get
    End Property

    Public Sub Ui(acao As Action)
        Iniciar()
        ancora.Invoke(acao)
    End Sub

    Public Function Ui(Of T)(funcao As Func(Of T)) As T
        Iniciar()
        Return CType(ancora.Invoke(funcao), T)
    End Function

    ''' <summary>Calls a private member of the program, as its own events do.</summary>
    Public Function Chamar(objeto As Object, nome As String, ParamArray args As Object()) As Object
        Dim m = objeto.GetType().GetMethod(nome, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public)
        Try
            Return m.Invoke(objeto, args)
        Catch ex As Reflection.TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    Public Function Tabela(sql As String) As DataTable
        Iniciar()
        Dim ds As New DataSet
        Module1.Banco(sql, ds)
        Return ds.Tables(0)
    End Function

    Public Function Valor(sql As String) As Object
        Return Tabela(sql).Rows(0)(0)
    End Function

    Public Sub Executar(sql As String)
        Iniciar()
        Module1.abreConexao_executa(sql)
    End Sub

    ''' <summary>Waits, while the UI thread runs the program's timers, until the condition holds.</summary>
    Public Function Esperar(condicao As Func(Of Boolean), Optional segundos As Integer = 60) As Boolean
        Dim fim = Now.AddSeconds(segundos)
        Do Until condicao()
            If Now > fim Then Return False
            Thread.Sleep(250)
        Loop
        Return True
    End Function

    ''' <summary>The texts shown so far, copied under the lock the UI thread adds them with.</summary>
    Public Function MensagensAteAgora() As String()
        SyncLock Mensagens
            Return Mensagens.ToArray()
        End SyncLock
    End Function

    Public Sub LimparMensagens()
        SyncLock Mensagens
            Mensagens.Clear()
        End SyncLock
    End Sub

    Public Function UltimaMensagem() As String
        SyncLock Mensagens
            Return If(Mensagens.Count = 0, "", Mensagens(Mensagens.Count - 1))
        End SyncLock
    End Function

    Public Function Arquivo(ParamArray partes As String()) As String
        Return Path.Combine({Pasta}.Concat(partes).ToArray())
    End Function

    ''' <summary>
    ''' Clicks a button of the main window, shown as the user sees it. While a message box of the send
    ''' timer is open (e.g. "Sistema DANFTaltatix está fechado" after a note is authorized) the window
    ''' is disabled and a click does nothing, so the click waits until the box is answered.
    ''' </summary>
    Public Sub Clicar(botao As Button)
        Assert.True(Esperar(Function() Ui(Function()
                                              Principal.Show()
                                              Principal.WindowState = FormWindowState.Normal
                                              If Not botao.CanSelect Then Return False
                                              botao.PerformClick()
                                              Return True
                                          End Function)), "Botão " & botao.Name & " não pôde ser clicado")
    End Sub

    ''' <summary>Clicks the button of a dialog that has this caption.</summary>
    Public Sub Clicar(f As Form, texto As String)
        Controles(f).OfType(Of Button).First(Function(b) b.Text = texto).PerformClick()
    End Sub

    Public Function Controles(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control).SelectMany(Function(x) {x}.Concat(Controles(x)))
    End Function

    ''' <summary>The demo note (stubs/dados.sql), which the send timer authorizes at start.</summary>
    Public Function NotaAutorizada() As DataRow
        ' The protocol file is the last thing the send writes for an authorized note.
        Assert.True(Esperar(Function() CStr(Valor("select situacao from notafiscal where idnota = 1")) = "S" AndAlso
                                File.Exists(Arquivo("NFE", "ENVIO", "ASSINA", "PROT-NFE000001.XML")), 90), String.Join(" | ", MensagensAteAgora()))
        Return Tabela("select chave, protocolo, nomearquivo, recibo from notafiscal where idnota = 1").Rows(0)
    End Function

    Private Sub Responder(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If f Is ancora OrElse Not f.Modal OrElse tratados.Contains(f) Then Continue For
            tratados.Add(f)
            If f.GetType().Name = "MessageBoxForm" Then
                Dim texto = String.Join(" ", f.GetType().GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).
                                        Where(Function(c) c.FieldType Is GetType(String)).Select(Function(c) CStr(c.GetValue(f))))
                SyncLock Mensagens
                    Mensagens.Add(texto)
                End SyncLock
                f.DialogResult = RespostaMsg
            ElseIf AoAbrir IsNot Nothing Then
                ' Posted, not run here: Mono does not tick a timer again while its handler runs,
                ' and the answer may open further dialogs.
                Dim resposta = AoAbrir
                ancora.BeginInvoke(Sub() resposta(f))
            Else
                f.DialogResult = DialogResult.Cancel
            End If
        Next
    End Sub

    Private Sub Bash(script As String, argumento As String)
        Dim p = Process.Start(New ProcessStartInfo("bash", "-c """ & script.Replace("""", "\""") & """ -- """ & argumento & """") With {
            .UseShellExecute = False, .WorkingDirectory = Raiz})
        p.WaitForExit()
        If p.ExitCode <> 0 Then Throw New Exception("ambiente: falhou " & script)
    End Sub

    Private Function AcharRaiz() As String
        Dim d = Path.GetDirectoryName(GetType(Ambiente).Assembly.Location)
        Do Until File.Exists(Path.Combine(d, "stubs", "ambiente.sh"))
            d = Path.GetDirectoryName(d)
        Loop
        Return d
    End Function
End Module
