' Shared helpers for SQL Server access, state-abbreviation codes, GZip compression, zero padding,
' XML serialization under the fiscal portal namespace, and Code 128 barcode images saved as JPG
' files. Every connection string is rebuilt at call time from NOMEIP and NOMEBANCO, so both must
' be assigned before any database helper runs. Each database helper opens and closes its own
' connection per call. Failures come back as new exceptions that carry only the inner message
' text. The barcode helpers write under the application startup folder and report success only
' after checking that the image file exists on disk.
Imports System.Data.SqlClient
Imports System.Text
Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.Xml
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.IO.Ports


Module Module1


#Region "Variaveis"




    Public ws As WebServicesNFe
    Public HoraConsulta As Date
    ''' <summary>
    ''' Starts as an empty certificate object rather than Nothing, so members can be read before a
    ''' real certificate with a private key is assigned.
    ''' </summary>
    Public ocertificadoGlobal As X509Certificate2 = New X509Certificate2
#End Region

    ''' <summary>
    ''' Server and database names that are concatenated into the connection string on each call;
    ''' changing them redirects every later call without any other reset.
    ''' </summary>
    Public NOMEBANCO As String
    Public NOMEIP As String


    ''' <summary>
    ''' Runs a statement that returns no rows and reports whether at least one row was affected.
    ''' </summary>
    Public Function abreConexao_executa(sql As String) As Boolean
        Dim cmd As New SqlCommand

        cmd.Connection = New SqlConnection("Data Source=" + NOMEIP + ";Initial Catalog=" + NOMEBANCO + ";User Id=SA;Password=<senha>;")
        Try
            cmd.Connection.Open()
            cmd.CommandText = sql
            ' ExecuteNonQuery returns the affected row count, or -1 for statements that are not
            ' INSERT, UPDATE or DELETE, so those statements and updates that match nothing yield
            ' False rather than an error.
            If cmd.ExecuteNonQuery() > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' The caught exception is not passed as InnerException, so only its message text and
            ' not its stack trace reaches the caller.
            Throw New Exception("Erro ao executar abreconexao_executa. Detalhes: " & ex.Message)
        Finally
            ' Runs even when Open itself failed; closing a connection that never opened does not
            ' throw.
            cmd.Connection.Close()
        End Try

    End Function
    ''' <summary>
    ''' Fills the caller's DataSet in place with the query result, clearing what an earlier query
    ''' left in it first.
    ''' </summary>
    Public Sub Banco(SQL As String, ByRef RECORD As System.Data.DataSet)


        Dim cn As New SqlConnection
        Dim da As SqlDataAdapter
        cn.ConnectionString = "Data Source=" & NOMEIP & ";Initial Catalog=" & NOMEBANCO & ";User Id=SA;Password=<senha>;"

        Try

            cn.Open()
            da = New SqlDataAdapter(SQL, cn)
            Try
                ' Reset removes tables, relations and schema and Clear removes rows, so columns
                ' from a previous query cannot merge with the new result; any error here is
                ' ignored so the fill still runs.
                RECORD.Reset()
                RECORD.Clear()

            Catch erro As Exception

            End Try


            Try
                da.Fill(RECORD)
            Catch erro As Exception
                ' An error from Fill is wrapped here and then caught again by the outer handler,
                ' so the final message always begins with the connection text even when the server
                ' was reached and only the SQL failed.
                Throw New Exception("Erro ao executar instrução SQL: " & erro.Message)
            Finally
                cn.Close()
            End Try
        Catch erro As Exception
            Throw New Exception("Não foi possível se conectar ao servidor: " & NOMEIP & ". Verifique se o servidor está ligado e o MSSQL esteja ativado. VERIFIQUE SE A PORTA 1433 DO FIREWALL ESTÁ LIBERADA." & erro.Message)
        Finally
            ' A second Close after the inner Finally has no effect on an already closed
            ' connection.
            cn.Close()
        End Try


    End Sub

    ''' <summary>
    ''' Gives the same connection string to callers that open and manage their own connection.
    ''' </summary>
    Public Function getStrCNX() As String

        Return "Data Source=" & NOMEIP & ";Initial Catalog=" & NOMEBANCO & ";User Id=SA;Password=<senha>;"

    End Function


    Public CGC As String
    Public CodigoDoEstado As Integer
    Public TipoDoAmbiente As Integer

    ''' <summary>
    ''' Reassigns the parameter with an integer that converts back to a string, so "SP" returns
    ''' "35". Matching is case sensitive, and any input not listed, lowercase included, is returned
    ''' unchanged.
    ''' </summary>
    Public Function CODUF(ByVal x As String) As String

        Select Case x

            Case "RO" : x = 11
            Case "AC" : x = 12
            Case "AM" : x = 13
            Case "RR" : x = 14
            Case "PA" : x = 15
            Case "AP" : x = 16
            Case "TO" : x = 17
            Case "MA" : x = 21
            Case "PI" : x = 22
            Case "CE" : x = 23
            Case "RN" : x = 24
            Case "PB" : x = 25
            Case "PE" : x = 26
            Case "AL" : x = 27
            Case "SE" : x = 28
            Case "BA" : x = 29
            Case "MG" : x = 31
            Case "ES" : x = 32
            Case "RJ" : x = 33
            Case "SP" : x = 35
            Case "PR" : x = 41
            Case "SC" : x = 42
            Case "RS" : x = 43
            Case "MS" : x = 50
            Case "MT" : x = 51
            Case "GO" : x = 52
            Case "DF" : x = 53

        End Select

        Return x
    End Function

    Public Function DecompressGZip(ByVal bytesToDecompress As Byte()) As Byte()
        Using input As GZipStream = New GZipStream(New MemoryStream(bytesToDecompress), CompressionMode.Decompress)
            ' The buffer holds 4096 bytes because VB array bounds give the upper index, not the
            ' length.
            Dim buffer = New Byte(4095) {}
            Using output As MemoryStream = New MemoryStream()
                Dim read As Integer

                Do
                    ' Read may return fewer bytes than requested; only a return of 0 signals end
                    ' of stream and stops the loop.
                    read = input.Read(buffer, 0, 4096)

                    If read > 0 Then
                        output.Write(buffer, 0, read)
                    End If
                Loop While read > 0

                Return output.ToArray()
            End Using
        End Using
    End Function


    Public Function CompressGZip(ByVal input As String, Optional ByVal encoding As Encoding = Nothing) As Byte()


        ' With no encoding given the text is stored as UTF-16 little-endian, so the reader must
        ' decode the decompressed bytes with the same encoding to get the original string.
        encoding = If(encoding, Encoding.Unicode)
        Dim input_bytes = encoding.GetBytes(input)

        Using outputStream = New MemoryStream()

            Using zip = New GZipStream(outputStream, CompressionMode.Compress)
                zip.Write(input_bytes, 0, input_bytes.Length)
            End Using
            ' ToArray is called after the GZipStream has been disposed, which writes the final
            ' block and the GZip trailer; reading the stream inside the inner Using would give an
            ' incomplete archive.
            Return outputStream.ToArray()
        End Using

    End Function


    ''' <summary>
    ''' Left-pads a trimmed value with zeros to exactly qtdZeros characters: "123" with 6 becomes
    ''' "000000123", then the rightmost 6 give "000123". Longer values lose their leftmost
    ''' characters, so "1234567" with 4 gives "4567".
    ''' </summary>
    Public Function COLOCAZERO(value As String, qtdZeros As Integer) As String


        value = value.Trim()
        value = Right(New String("0", qtdZeros) & value, qtdZeros)

        Return value

    End Function


    Public Function Serializar(objeto As Object) As String

        Dim sb As New StringBuilder()
        Dim serializer As XmlSerializer = New XmlSerializer(objeto.GetType())
        Dim emptyNamepsaces As XmlSerializerNamespaces = New XmlSerializerNamespaces()

        ' Mapping the empty prefix to the namespace makes the root and child elements carry it as
        ' the default namespace without a prefix, and stops the serializer from adding its own xsi
        ' and xsd declarations.
        emptyNamepsaces.Add(String.Empty, "http://www.portalfiscal.inf.br/nfe")

        Dim settings As XmlWriterSettings = New XmlWriterSettings()
        settings.OmitXmlDeclaration = False
        settings.Indent = True
        settings.Encoding = Encoding.UTF8 ' You can use whatever encoding you want

        Dim writter As XmlWriter = System.Xml.XmlWriter.Create(sb, settings)


        serializer.Serialize(writter, objeto, emptyNamepsaces)

        Return sb.ToString()


    End Function

    ''' <summary>
    ''' With no As clause the result is an Object, so the caller must cast it to tipo; the root
    ''' element of xml must match what XmlSerializer expects for that type.
    ''' </summary>
    Public Function Deserializar(xml As String, tipo As System.Type)

        Dim sr As System.IO.StringReader = New StringReader(xml)

        Dim serializer As XmlSerializer = New XmlSerializer(tipo)

        Return serializer.Deserialize(sr)

    End Function

    Public Function GERACODIGODEBARRAS(chave As String, nomearquivo As String) As Boolean
        Try
            ' Code 128 subset C encodes digits in pairs, so the key is expected to be an even
            ' number of digits.
            Dim b As New BarcodeLib.Barcode(chave, BarcodeLib.TYPE.CODE128C)


            b.Encode(BarcodeLib.TYPE.CODE128C, chave, 280, 40)
            ' The file name is uppercased and ".XML" is removed, so "nota1.xml" becomes
            ' "NOTA1.JPG" in the CODIGOBARRA folder; the whole path is uppercased too.
            b.SaveImage(Application.StartupPath.ToUpper & "\NFE\DANF\CODIGOBARRA\" & Replace(UCase(nomearquivo), ".XML", "") & ".JPG", BarcodeLib.SaveTypes.JPG)

            ' Success is judged by whether the file exists on disk, not by what the save call
            ' returned.
            If System.IO.File.Exists(Application.StartupPath.ToUpper & "\NFE\DANF\CODIGOBARRA\" & Replace(UCase(nomearquivo), ".XML", "") & ".JPG") Then
                Return True
            Else
                MsgBox("Imagem de codigo de barras não foi criada")
                Return False
            End If
        Catch ex As Exception
            ' This variant reports errors in a message box and returns False, while the two
            ' helpers below throw instead.
            MessageBox.Show("Erro ao gerar codigo de barras . Detalhes: " & ex.Message)
            Return False
        End Try
    End Function
    Public Function GERACODIGODEBARRASAUXILIAR(ChaveAuxiliar As String) As Boolean
        Try

            Dim b As New BarcodeLib.Barcode(ChaveAuxiliar, BarcodeLib.TYPE.CODE128C)


            b.Encode(BarcodeLib.TYPE.CODE128C, ChaveAuxiliar, 280, 40)
            ' The file name is "AUX" followed by the key itself, with no uppercasing or ".XML"
            ' removal of the key.
            b.SaveImage(Application.StartupPath.ToUpper & "\NFE\DANF\CODIGOBARRA\AUX" & ChaveAuxiliar & ".JPG", BarcodeLib.SaveTypes.JPG)

            If System.IO.File.Exists(Application.StartupPath.ToUpper & "\NFE\DANF\CODIGOBARRA\AUX" & ChaveAuxiliar & ".JPG") Then
                Return True
            Else
                MsgBox("Imagem de codigo de barras não foi criada.")
                Return False
            End If

        Catch ex As Exception
            Throw New Exception("Erro ao gerar codigo de barras auxiliar. Detalhes: " & ex.Message)
        End Try
    End Function
    Public Function GERACODIGODEBARRASCHAVEAUXILIAR(ChaveN As String, ChaveNNome As String) As Boolean
        Try
            ' The barcode content comes from ChaveNNome, while the file name is built from ChaveN
            ' with the same uppercasing and ".XML" removal as GERACODIGODEBARRAS.
            Dim b As New BarcodeLib.Barcode(ChaveNNome, BarcodeLib.TYPE.CODE128C)
            b.Encode(BarcodeLib.TYPE.CODE128C, ChaveNNome, 280, 40)
            b.SaveImage(Application.StartupPath.ToUpper & "\NFE\DANF\CODIGOBARRA\" & Replace(UCase(ChaveN), ".XML", "") & ".JPG", BarcodeLib.SaveTypes.JPG)

            If System.IO.File.Exists(Application.StartupPath.ToUpper & "\NFE\DANF\CODIGOBARRA\" & Replace(UCase(ChaveN), ".XML", "") & ".JPG") Then
                Return True
            Else
                MsgBox("Imagem de codigo de barras não foi criada")
                Return False
            End If


        Catch ex As Exception
            Throw New Exception("Erro ao gerar codigo de barras chave auxiliar. Detalhes: " & ex.Message)
        End Try
    End Function
End Module
