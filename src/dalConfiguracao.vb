' Reads and writes the application's settings, which are stored as property-name and value text
' pairs through stored procedures. Inserir(clsParametros) flattens a clsParametros into those
' pairs inside one SqlClient transaction, and Parametros() rebuilds a clsParametros from the same
' pairs, so each key and conversion written in one must be matched by the same key and the reverse
' conversion in the other. Lists are joined with ";" on write and split on ";" on read, and two of
' the passwords pass through Seguranca on the way in and on the way out. The remaining methods
' handle one clsConfiguracao pair at a time through defaultDB, and GetInstance hands out one
' shared instance that is created on the first call.
Option Explicit On
Imports Classes
Imports VistaDB
Imports VistaDB.Provider
Imports VistaDB.DDA

''' <summary>
''' The single-pair methods go through defaultDB, while Inserir(clsParametros) and Parametros open
''' their own SqlConnection from DALConn.StringCnn, so the two groups do not share a connection or a
''' transaction.
''' </summary>
Public Class dalConfiguracao
    Inherits dalBase

    ''' <summary>
    ''' Shared by every caller of GetInstance; it stays Nothing until the first call and is never
    ''' reset afterwards in this class.
    ''' </summary>
    Private Shared MinhaInstancia As dalConfiguracao

    ''' <summary>
    ''' Creates the instance lazily: the first call builds it, and every later call returns that
    ''' same object.
    ''' </summary>
    Public Shared Function GetInstance() As dalConfiguracao
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New dalConfiguracao
        End If
        Return MinhaInstancia
    End Function

    ''' <summary>
    ''' Writes one name/value row through Inserir_Configuracao on the caller's connection and
    ''' transaction, so the row exists only if the caller later commits. Valor is a String, so
    ''' numeric and flag arguments arrive already converted to text, for example a port of 25
    ''' becomes "25".
    ''' </summary>
    Private Sub InserirParametro(cnn As SqlClient.SqlConnection, trans As SqlClient.SqlTransaction, Propriedade As String, Valor As String)
        ' The transaction must be passed in, because SqlClient refuses to run a command on a
        ' connection that has a pending transaction unless the command is enlisted in it.
        Using cmd As New SqlClient.SqlCommand("Inserir_Configuracao", cnn, trans)
            ' AddWithValue below takes the parameter type from the .NET value, and a Nothing
            ' Propriedade or Valor is not mapped to DBNull here, unlike the
            ' Inserir(clsConfiguracao) overload.
            cmd.CommandType = CommandType.StoredProcedure

            ' @Propriedade
            cmd.Parameters.AddWithValue("Propriedade", Propriedade)

            ' @Valor
            cmd.Parameters.AddWithValue("Valor", Valor)

            ' Executar a SP
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Replaces the whole configuration in one transaction. It deletes every setting and then
    ''' inserts each key again. If any insert throws, the transaction is disposed without Commit and
    ''' rolls back, so the previous settings remain. ImpressaoEspLevDireto, PastaTabelas,
    ''' PastaAnexos and AprovacaoFreteClienteContas are written only when they are not Nothing.
    ''' </summary>
    Public Sub Inserir(Parametros As clsParametros)
        ' A dedicated connection is needed because the SqlTransaction opened below belongs to this
        ' connection, and InserirParametro joins every insert to it.
        Using cnn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using trans = cnn.BeginTransaction

                ' Eliminar todas as configurações
                Using cmd As New SqlClient.SqlCommand("Eliminar_Configuracoes", cnn, trans)
                    ' All existing rows are removed before any insert, so any key not written
                    ' below is absent after the commit. For example, a guarded key whose value is
                    ' Nothing disappears, and the next Parametros() call leaves that property as
                    ' clsParametros constructs it.
                    cmd.CommandType = CommandType.StoredProcedure
                    ' Executar a SP
                    cmd.ExecuteNonQuery()
                End Using

                Dim vLista = ""

                ' Each key string here must match the string that Parametros() looks up. A key
                ' that is renamed on only one side is still written but is never read back.
                InserirParametro(cnn, trans, "SMTP_Server", Parametros.SMTP_Server)
                InserirParametro(cnn, trans, "SMTP_User", Parametros.SMTP_User)
                ' SMTP_Password is stored through Seguranca.Encriptar and read back through
                ' Seguranca.Desencriptar, so the two calls must stay paired.
                InserirParametro(cnn, trans, "SMTP_Password", Seguranca.Encriptar(Parametros.SMTP_Password))
                ' IIf returns an Object holding 1 or 0, which reaches the String parameter as "1"
                ' or "0". Parametros() reads "0" as False and any other text as True.
                InserirParametro(cnn, trans, "SMTP_SSL", IIf(Parametros.SMTP_SSL, 1, 0))
                ' The port is stored as its decimal text and parsed back with CInt when
                ' Parametros() runs.
                InserirParametro(cnn, trans, "SMTP_Port", Parametros.SMTP_Port)
                InserirParametro(cnn, trans, "Filial", Parametros.Filial)
                InserirParametro(cnn, trans, "Serie", Parametros.Serie)
                InserirParametro(cnn, trans, "TipoDoc", Parametros.TipoDoc)
                InserirParametro(cnn, trans, "Pasta_Upload_PODs", Parametros.Pasta_Upload_PODs)
                InserirParametro(cnn, trans, "UPS_Empresa", Parametros.UPS_Empresa)
                InserirParametro(cnn, trans, "UPS_Contacto", Parametros.UPS_Contacto)
                InserirParametro(cnn, trans, "UPS_Morada1", Parametros.UPS_Morada1)
                InserirParametro(cnn, trans, "UPS_Morada2", Parametros.UPS_Morada2)
                InserirParametro(cnn, trans, "UPS_Pais", Parametros.UPS_Pais)
                InserirParametro(cnn, trans, "UPS_Localidade", Parametros.UPS_Localidade)
                InserirParametro(cnn, trans, "UPS_Telefone", Parametros.UPS_Telefone)
                InserirParametro(cnn, trans, "UPS_FAX", Parametros.UPS_FAX)
                InserirParametro(cnn, trans, "UPS_NIF", Parametros.UPS_NIF)
                InserirParametro(cnn, trans, "UPS_Conta_UPS", Parametros.UPS_Conta_UPS)
                InserirParametro(cnn, trans, "UPS_PastaXML", Parametros.UPS_PastaXML)
                ' The list is joined with ";" and the final separator is then dropped: {"A1","B2"}
                ' gives "A1;B2;" and then "A1;B2", while an empty list leaves "". A Nothing
                ' UPS_Contas throws in For Each, and the whole save is rolled back.
                vLista = ""
                For Each vi In Parametros.UPS_Contas
                    vLista = vLista & vi & ";"
                Next
                If vLista.EndsWith(";") Then vLista = vLista.Substring(0, vLista.Length - 1)
                InserirParametro(cnn, trans, "UPS_Contas", vLista)
                InserirParametro(cnn, trans, "UPS_User", Parametros.UPS_User)
                ' UPS_Password is stored as given, with no Seguranca call, and Parametros() reads
                ' it back unchanged.
                InserirParametro(cnn, trans, "UPS_Password", Parametros.UPS_Password)
                ' String.Join yields the same text as the loops, for example {"A1","B2"} becomes
                ' "A1;B2". ToArray on a Nothing list throws and rolls back the save, so this list
                ' and Chronopost_Contas must be set before calling.
                InserirParametro(cnn, trans, "Envialia_Contas", String.Join(";", Parametros.Envialia_Contas.ToArray))

                InserirParametro(cnn, trans, "Chronopost_Contas", String.Join(";", Parametros.Chronopost_Contas.ToArray))
                InserirParametro(cnn, trans, "ChronopostFolder", Parametros.ChronopostFolder)

                vLista = ""
                For Each vi In Parametros.Ochoa_Contas
                    vLista = vLista & vi & ";"
                Next
                If vLista.EndsWith(";") Then vLista = vLista.Substring(0, vLista.Length - 1)
                ' The joined Ochoa_Contas list is stored under "Ochoa_Conta", while the single
                ' Ochoa_Conta value uses "Ochoa_Conta_". Parametros() reads both back with these
                ' same two keys.
                InserirParametro(cnn, trans, "Ochoa_Conta", vLista)
                InserirParametro(cnn, trans, "Ochoa_Conta_", Parametros.Ochoa_Conta)
                ' Encrypted like SMTP_Password, and decrypted by Parametros() under the same key.
                InserirParametro(cnn, trans, "Ochoa_Password", Seguranca.Encriptar(Parametros.Ochoa_Password))

                InserirParametro(cnn, trans, "Medur_Conta", Parametros.Medur_Conta)
                InserirParametro(cnn, trans, "Medur_Praca", Parametros.Medur_Praca)

                vLista = ""
                For Each vi In Parametros.Transporta_Contas
                    vLista = vLista & vi & ";"
                Next
                If vLista.EndsWith(";") Then vLista = vLista.Substring(0, vLista.Length - 1)
                ' Same join and trailing-separator trim as the UPS_Contas loop above.
                InserirParametro(cnn, trans, "Transporta_Contas", vLista)
                InserirParametro(cnn, trans, "TransportaContaDAC", Parametros.TransportaContaDAC)
                InserirParametro(cnn, trans, "TransportaFolder", Parametros.TransportaFolder)

                vLista = ""
                For Each vi In Parametros.Redur_Contas
                    vLista = vLista & vi & ";"
                Next
                If vLista.EndsWith(";") Then vLista = vLista.Substring(0, vLista.Length - 1)
                ' Same join and trim, so an empty Redur_Contas list is stored as "".
                InserirParametro(cnn, trans, "Redur_Contas", vLista)

                InserirParametro(cnn, trans, "Redur_Prefixo_Cliente", Parametros.Redur_Prefixo_Cliente)
                InserirParametro(cnn, trans, "Redur_Codigo_Cliente", Parametros.Redur_Codigo_Cliente)
                InserirParametro(cnn, trans, "Redur_Codigo_Remetente", Parametros.Redur_Codigo_Remetente)
                InserirParametro(cnn, trans, "Redur_Codigo_Produto", Parametros.Redur_Codigo_Produto)
                InserirParametro(cnn, trans, "Redur_Codigo_Documentacao", Parametros.Redur_Codigo_Documentacao)
                InserirParametro(cnn, trans, "Redur_TipodeMercancia", Parametros.Redur_TipodeMercancia)
                InserirParametro(cnn, trans, "RedurFolder", Parametros.RedurFolder)


                vLista = ""
                For Each vi In Parametros.GLS_Contas
                    vLista = vLista & vi & ";"
                Next
                If vLista.EndsWith(";") Then vLista = vLista.Substring(0, vLista.Length - 1)
                InserirParametro(cnn, trans, "GLS_Contas", vLista)
                InserirParametro(cnn, trans, "GLSFile", Parametros.GLSFile)
                InserirParametro(cnn, trans, "GLSFolder", Parametros.GLSFolder)

                ' Decimal settings become text through the String parameter using the thread's
                ' current culture, and Parametros() parses them back with CDec, which also uses
                ' the current culture. A value of 2.5 saved as "2,5" under a comma-decimal culture
                ' reads back correctly only under a culture that uses the same separator.
                InserirParametro(cnn, trans, "Caixa_Irregular_Valor", Parametros.Caixa_Irregular_Valor)
                InserirParametro(cnn, trans, "Contra_Reembolso_Internacional", Parametros.Contra_Reembolso_Internacional)
                InserirParametro(cnn, trans, "Contra_Reembolso_Nacional", Parametros.Contra_Reembolso_Nacional)
                InserirParametro(cnn, trans, "Seguro_Internacional_Percentagem", Parametros.Seguro_Internacional_Percentagem)
                InserirParametro(cnn, trans, "Seguro_Internacional_Valor_Minimo", Parametros.Seguro_Internacional_Valor_Minimo)
                InserirParametro(cnn, trans, "Seguro_Nacional_Percentagem", Parametros.Seguro_Nacional_Percentagem)
                InserirParametro(cnn, trans, "Seguro_Nacional_Valor_Minimo", Parametros.Seguro_Nacional_Valor_Minimo)

                ' Stored verbatim, so any ";" inside SMSTexto is kept because this key is never
                ' split on read.
                InserirParametro(cnn, trans, "SMSTexto", Parametros.SMSTexto)

                InserirParametro(cnn, trans, "EmpresaNome", Parametros.EmpresaNome)
                InserirParametro(cnn, trans, "EmpresaContacto", Parametros.EmpresaContacto)
                InserirParametro(cnn, trans, "EmpresaTelefone", Parametros.EmpresaTelefone)
                InserirParametro(cnn, trans, "EmpresaMorada1", Parametros.EmpresaMorada1)
                InserirParametro(cnn, trans, "EmpresaMorada2", Parametros.EmpresaMorada2)
                InserirParametro(cnn, trans, "EmpresaCodigoPostal", Parametros.EmpresaCodigoPostal)
                InserirParametro(cnn, trans, "EmpresaLocalidade", Parametros.EmpresaLocalidade)
                InserirParametro(cnn, trans, "EmpresaPais", Parametros.EmpresaPais)

                ' These four keys are skipped when Nothing, and because the table was emptied
                ' first, a skipped key is simply absent after the commit. The two list values are
                ' joined with ";", and Parametros() lowercases them when reading.
                If Parametros.ImpressaoEspLevDireto IsNot Nothing Then InserirParametro(cnn, trans, "ImpressaoEspLevDireto", String.Join(";", Parametros.ImpressaoEspLevDireto.ToArray))
                If Parametros.PastaTabelas IsNot Nothing Then InserirParametro(cnn, trans, "PastaTabelas", Parametros.PastaTabelas)
                If Parametros.PastaAnexos IsNot Nothing Then InserirParametro(cnn, trans, "PastaAnexos", Parametros.PastaAnexos)
                If Parametros.AprovacaoFreteClienteContas IsNot Nothing Then InserirParametro(cnn, trans, "AprovacaoFreteClienteContas", String.Join(";", Parametros.AprovacaoFreteClienteContas.ToArray))

                trans.Commit()
                cnn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Inserts a single pair through defaultDB, sending DBNull for a Propriedade or Valor that is
    ''' empty or Nothing. It does not take part in the transaction used by Inserir(clsParametros).
    ''' </summary>
    Public Sub Inserir(ByVal umConfiguracao As clsConfiguracao)
        Using cmd = defaultDB.GetStoredProcCommand("Inserir_Configuracao")

            ' @Propriedade
            defaultDB.AddInParameter(cmd, "Propriedade", System.Data.DbType.String, If(Not String.IsNullOrEmpty(umConfiguracao.Propriedade), umConfiguracao.Propriedade, DBNull.Value))

            ' @Valor
            defaultDB.AddInParameter(cmd, "Valor", System.Data.DbType.String, If(Not String.IsNullOrEmpty(umConfiguracao.Valor), umConfiguracao.Valor, DBNull.Value))

            ' Executar a SP
            defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub

    ''' <summary>
    ''' Deletes one pair through Eliminar_Configuracao. Unlike Inserir and Alterar, the name is
    ''' passed as is, and an empty or Nothing name is not mapped to DBNull.
    ''' </summary>
    Public Sub Eliminar(ByVal Propriedade As String)
        Using cmd = defaultDB.GetStoredProcCommand("Eliminar_Configuracao")

            ' @Propriedade
            defaultDB.AddInParameter(cmd, "Propriedade", System.Data.DbType.String, Propriedade)

            ' Executar a SP
            defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub

    ''' <summary>
    ''' Uses the same parameters and the same empty-or-Nothing-to-DBNull mapping as
    ''' Inserir(clsConfiguracao), but sends them to Alterar_Configuracao.
    ''' </summary>
    Public Sub Alterar(ByVal umConfiguracao As clsConfiguracao)
        Using cmd = defaultDB.GetStoredProcCommand("Alterar_Configuracao")

            ' @Propriedade
            defaultDB.AddInParameter(cmd, "Propriedade", System.Data.DbType.String, If(Not String.IsNullOrEmpty(umConfiguracao.Propriedade), umConfiguracao.Propriedade, DBNull.Value))

            ' @Valor
            defaultDB.AddInParameter(cmd, "Valor", System.Data.DbType.String, If(Not String.IsNullOrEmpty(umConfiguracao.Valor), umConfiguracao.Valor, DBNull.Value))

            ' Executar a SP
            defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub

    ''' <summary>
    ''' Runs ver_Configuracao through defaultDB without parameters and turns each row into a
    ''' clsConfiguracao, with DBNull columns becoming Nothing. It returns an empty list, never
    ''' Nothing, when there are no rows or the reader is Nothing.
    ''' </summary>
    Public Function Lista() As List(Of clsConfiguracao)
        Dim Tabela = New List(Of clsConfiguracao)
        Using drResultados As IDataReader = defaultDB.ExecuteReader("ver_Configuracao")
            If Not drResultados Is Nothing Then
                Do While drResultados.Read
                    Dim umConfiguracao As New clsConfiguracao

                    ' Propriedade
                    umConfiguracao.Propriedade = CStr(IIf(drResultados("Propriedade") Is DBNull.Value, Nothing, drResultados("Propriedade")))

                    ' Valor
                    umConfiguracao.Valor = CStr(IIf(drResultados("Valor") Is DBNull.Value, Nothing, drResultados("Valor")))

                    Tabela.Add(umConfiguracao)
                Loop
            End If
        End Using
        Return Tabela
    End Function

    ''' <summary>
    ''' Loads every row of ver_Configuracoes into a DataTable and copies each known key into a new
    ''' clsParametros. Column 0 is read as the key and column 1 as the value, so the procedure's
    ''' column order matters. A missing key leaves its property as constructed, except for the list
    ''' properties that are preset below.
    ''' </summary>
    Public Function Parametros() As clsParametros
        Dim Tabela = New clsParametros
        Using dt As New DataTable

            ' DataAdapter
            Using cnn As New SqlClient.SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New SqlClient.SqlDataAdapter("ver_Configuracoes", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' The connection and adapter are disposed right after Fill, so every lookup
                    ' below works on the in-memory table.
                    da.Fill(dt)
                End Using
            End Using

            If Not dt Is Nothing Then

                ' Making column 0 the primary key lets Rows.Find look a row up by property name,
                ' and Find returns Nothing for a name with no row. Setting the key throws if two
                ' rows share a name.
                dt.PrimaryKey = New DataColumn(0) {dt.Columns(0)}

                ' Each block finds the row twice, once to test it and once to read column 1.
                If dt.Rows.Find("SMTP_Server") IsNot Nothing Then
                    Tabela.SMTP_Server = CStr(dt.Rows.Find("SMTP_Server")(1))
                End If

                If dt.Rows.Find("SMTP_User") IsNot Nothing Then
                    Tabela.SMTP_User = CStr(dt.Rows.Find("SMTP_User")(1))
                End If

                If dt.Rows.Find("SMTP_Password") IsNot Nothing Then
                    Tabela.SMTP_Password = Seguranca.Desencriptar(CStr(dt.Rows.Find("SMTP_Password")(1)))
                End If

                If dt.Rows.Find("SMTP_SSL") IsNot Nothing Then
                    ' Any stored text other than "0" becomes True, so "1", "true" and an empty
                    ' string all read as True.
                    Tabela.SMTP_SSL = CBool(IIf(dt.Rows.Find("SMTP_SSL")(1) = "0", False, True))
                End If

                If dt.Rows.Find("SMTP_Port") IsNot Nothing Then
                    ' CInt throws on text that is not a whole number, which aborts the whole read,
                    ' not just this setting. The CDec reads below behave the same way.
                    Tabela.SMTP_Port = CInt(dt.Rows.Find("SMTP_Port")(1))
                End If

                If dt.Rows.Find("Filial") IsNot Nothing Then
                    Tabela.Filial = CStr(dt.Rows.Find("Filial")(1))
                End If

                If dt.Rows.Find("Serie") IsNot Nothing Then
                    Tabela.Serie = CStr(dt.Rows.Find("Serie")(1))
                End If

                If dt.Rows.Find("TipoDoc") IsNot Nothing Then
                    Tabela.TipoDoc = CStr(dt.Rows.Find("TipoDoc")(1))
                End If

                If dt.Rows.Find("Pasta_Upload_PODs") IsNot Nothing Then
                    Tabela.Pasta_Upload_PODs = CStr(dt.Rows.Find("Pasta_Upload_PODs")(1))
                End If

                If dt.Rows.Find("UPS_Empresa") IsNot Nothing Then
                    Tabela.UPS_Empresa = CStr(dt.Rows.Find("UPS_Empresa")(1))
                End If

                If dt.Rows.Find("UPS_Contacto") IsNot Nothing Then
                    Tabela.UPS_Contacto = CStr(dt.Rows.Find("UPS_Contacto")(1))
                End If

                If dt.Rows.Find("UPS_Morada1") IsNot Nothing Then
                    Tabela.UPS_Morada1 = CStr(dt.Rows.Find("UPS_Morada1")(1))
                End If

                If dt.Rows.Find("UPS_Morada2") IsNot Nothing Then
                    Tabela.UPS_Morada2 = CStr(dt.Rows.Find("UPS_Morada2")(1))
                End If

                If dt.Rows.Find("UPS_Pais") IsNot Nothing Then
                    Tabela.UPS_Pais = CStr(dt.Rows.Find("UPS_Pais")(1))
                End If

                If dt.Rows.Find("UPS_Localidade") IsNot Nothing Then
                    Tabela.UPS_Localidade = CStr(dt.Rows.Find("UPS_Localidade")(1))
                End If

                If dt.Rows.Find("UPS_Telefone") IsNot Nothing Then
                    Tabela.UPS_Telefone = CStr(dt.Rows.Find("UPS_Telefone")(1))
                End If

                If dt.Rows.Find("UPS_FAX") IsNot Nothing Then
                    Tabela.UPS_FAX = CStr(dt.Rows.Find("UPS_FAX")(1))
                End If

                If dt.Rows.Find("UPS_NIF") IsNot Nothing Then
                    Tabela.UPS_NIF = CStr(dt.Rows.Find("UPS_NIF")(1))
                End If

                If dt.Rows.Find("UPS_Conta_UPS") IsNot Nothing Then
                    Tabela.UPS_Conta_UPS = CStr(dt.Rows.Find("UPS_Conta_UPS")(1))
                End If

                If dt.Rows.Find("UPS_PastaXML") IsNot Nothing Then
                    Tabela.UPS_PastaXML = CStr(dt.Rows.Find("UPS_PastaXML")(1))
                End If

                ' The list is created before the lookup, so a missing key gives an empty list
                ' rather than Nothing. Split keeps empty pieces: "A1;B2" gives {"A1","B2"}, but a
                ' stored "" gives a one-item list holding "".
                Tabela.UPS_Contas = New List(Of String)
                If dt.Rows.Find("UPS_Contas") IsNot Nothing Then
                    For Each vi In dt.Rows.Find("UPS_Contas")(1).ToString.Split(";")
                        Tabela.UPS_Contas.Add(vi)
                    Next
                End If

                If dt.Rows.Find("UPS_User") IsNot Nothing Then
                    Tabela.UPS_User = CStr(dt.Rows.Find("UPS_User")(1))
                End If

                If dt.Rows.Find("UPS_Password") IsNot Nothing Then
                    Tabela.UPS_Password = CStr(dt.Rows.Find("UPS_Password")(1))
                End If

                If dt.Rows.Find("Medur_Conta") IsNot Nothing Then
                    Tabela.Medur_Conta = CStr(dt.Rows.Find("Medur_Conta")(1))
                End If

                If dt.Rows.Find("Medur_Praca") IsNot Nothing Then
                    Tabela.Medur_Praca = CStr(dt.Rows.Find("Medur_Praca")(1))
                End If


                ' Same preset and split as UPS_Contas.
                Tabela.Transporta_Contas = New List(Of String)
                If dt.Rows.Find("Transporta_Contas") IsNot Nothing Then
                    For Each vi In dt.Rows.Find("Transporta_Contas")(1).ToString.Split(";")
                        Tabela.Transporta_Contas.Add(vi)
                    Next
                End If

                If dt.Rows.Find("TransportaContaDAC") IsNot Nothing Then
                    Tabela.TransportaContaDAC = CStr(dt.Rows.Find("TransportaContaDAC")(1))
                End If

                If dt.Rows.Find("TransportaFolder") IsNot Nothing Then
                    Tabela.TransportaFolder = CStr(dt.Rows.Find("TransportaFolder")(1))
                End If


                Tabela.Ochoa_Contas = New List(Of String)
                ' The list is read from key "Ochoa_Conta" and the single value from
                ' "Ochoa_Conta_", mirroring how Inserir wrote them.
                If dt.Rows.Find("Ochoa_Conta") IsNot Nothing Then
                    For Each vi In dt.Rows.Find("Ochoa_Conta")(1).ToString.Split(";")
                        Tabela.Ochoa_Contas.Add(vi)
                    Next
                End If

                If dt.Rows.Find("Ochoa_Conta_") IsNot Nothing Then
                    Tabela.Ochoa_Conta = CStr(dt.Rows.Find("Ochoa_Conta_")(1))
                End If


                If dt.Rows.Find("Ochoa_Password") IsNot Nothing Then
                    ' Reverses the Seguranca.Encriptar applied when Inserir saved this value.
                    Tabela.Ochoa_Password = Seguranca.Desencriptar(CStr(dt.Rows.Find("Ochoa_Password")(1)))
                End If

                If dt.Rows.Find("Caixa_Irregular_Valor") IsNot Nothing Then
                    ' CDec parses with the current culture, so the text must use the same decimal
                    ' separator that was in effect when Inserir wrote it.
                    Tabela.Caixa_Irregular_Valor = CDec(dt.Rows.Find("Caixa_Irregular_Valor")(1))
                End If

                If dt.Rows.Find("Contra_Reembolso_Internacional") IsNot Nothing Then
                    Tabela.Contra_Reembolso_Internacional = CDec(dt.Rows.Find("Contra_Reembolso_Internacional")(1))
                End If

                If dt.Rows.Find("Contra_Reembolso_Nacional") IsNot Nothing Then
                    Tabela.Contra_Reembolso_Nacional = CDec(dt.Rows.Find("Contra_Reembolso_Nacional")(1))
                End If

                If dt.Rows.Find("Seguro_Internacional_Percentagem") IsNot Nothing Then
                    Tabela.Seguro_Internacional_Percentagem = CDec(dt.Rows.Find("Seguro_Internacional_Percentagem")(1))
                End If

                If dt.Rows.Find("Seguro_Internacional_Valor_Minimo") IsNot Nothing Then
                    Tabela.Seguro_Internacional_Valor_Minimo = CDec(dt.Rows.Find("Seguro_Internacional_Valor_Minimo")(1))
                End If

                If dt.Rows.Find("Seguro_Nacional_Percentagem") IsNot Nothing Then
                    Tabela.Seguro_Nacional_Percentagem = CDec(dt.Rows.Find("Seguro_Nacional_Percentagem")(1))
                End If

                If dt.Rows.Find("Seguro_Nacional_Valor_Minimo") IsNot Nothing Then
                    Tabela.Seguro_Nacional_Valor_Minimo = CDec(dt.Rows.Find("Seguro_Nacional_Valor_Minimo")(1))
                End If

                ' Same preset and split as the other account lists, so a stored "" again gives one
                ' empty item.
                Tabela.Chronopost_Contas = New List(Of String)
                If dt.Rows.Find("Chronopost_Contas") IsNot Nothing Then
                    For Each vi In dt.Rows.Find("Chronopost_Contas")(1).ToString.Split(";")
                        Tabela.Chronopost_Contas.Add(vi)
                    Next
                End If

                If dt.Rows.Find("ChronopostFolder") IsNot Nothing Then
                    Tabela.ChronopostFolder = CStr(dt.Rows.Find("ChronopostFolder")(1))
                End If

                Tabela.Redur_Contas = New List(Of String)
                If dt.Rows.Find("Redur_Contas") IsNot Nothing Then
                    For Each vi In dt.Rows.Find("Redur_Contas")(1).ToString.Split(";")
                        Tabela.Redur_Contas.Add(vi)
                    Next
                End If

                If dt.Rows.Find("Redur_Prefixo_Cliente") IsNot Nothing Then
                    Tabela.Redur_Prefixo_Cliente = CStr(dt.Rows.Find("Redur_Prefixo_Cliente")(1))
                End If

                If dt.Rows.Find("Redur_Codigo_Cliente") IsNot Nothing Then
                    Tabela.Redur_Codigo_Cliente = CStr(dt.Rows.Find("Redur_Codigo_Cliente")(1))
                End If

                If dt.Rows.Find("Redur_Codigo_Remetente") IsNot Nothing Then
                    Tabela.Redur_Codigo_Remetente = CStr(dt.Rows.Find("Redur_Codigo_Remetente")(1))
                End If

                If dt.Rows.Find("Redur_Codigo_Produto") IsNot Nothing Then
                    Tabela.Redur_Codigo_Produto = CStr(dt.Rows.Find("Redur_Codigo_Produto")(1))
                End If

                If dt.Rows.Find("Redur_Codigo_Documentacao") IsNot Nothing Then
                    Tabela.Redur_Codigo_Documentacao = CStr(dt.Rows.Find("Redur_Codigo_Documentacao")(1))
                End If

                If dt.Rows.Find("Redur_TipodeMercancia") IsNot Nothing Then
                    Tabela.Redur_TipodeMercancia = CStr(dt.Rows.Find("Redur_TipodeMercancia")(1))
                End If

                If dt.Rows.Find("RedurFolder") IsNot Nothing Then
                    Tabela.RedurFolder = CStr(dt.Rows.Find("RedurFolder")(1))
                End If

                Tabela.GLS_Contas = New List(Of String)
                If dt.Rows.Find("GLS_Contas") IsNot Nothing Then
                    For Each vi In dt.Rows.Find("GLS_Contas")(1).ToString.Split(";")
                        Tabela.GLS_Contas.Add(vi)
                    Next
                End If

                If dt.Rows.Find("GLSFile") IsNot Nothing Then
                    Tabela.GLSFile = CStr(dt.Rows.Find("GLSFile")(1))
                End If

                If dt.Rows.Find("GLSFolder") IsNot Nothing Then
                    Tabela.GLSFolder = CStr(dt.Rows.Find("GLSFolder")(1))
                End If


                ' The preset empty list is replaced by the split result when the key exists, with
                ' the same empty-piece behaviour as the loops above.
                Tabela.Envialia_Contas = New List(Of String)
                If dt.Rows.Find("Envialia_Contas") IsNot Nothing Then
                    Tabela.Envialia_Contas = dt.Rows.Find("Envialia_Contas")(1).ToString.Split(";").ToList
                End If


                If dt.Rows.Find("SMSTexto") IsNot Nothing Then
                    Tabela.SMSTexto = CStr(dt.Rows.Find("SMSTexto")(1))
                End If

                If dt.Rows.Find("EmpresaNome") IsNot Nothing Then
                    Tabela.EmpresaNome = CStr(dt.Rows.Find("EmpresaNome")(1))
                End If

                If dt.Rows.Find("EmpresaContacto") IsNot Nothing Then
                    Tabela.EmpresaContacto = CStr(dt.Rows.Find("EmpresaContacto")(1))
                End If

                If dt.Rows.Find("EmpresaTelefone") IsNot Nothing Then
                    Tabela.EmpresaTelefone = CStr(dt.Rows.Find("EmpresaTelefone")(1))
                End If

                If dt.Rows.Find("EmpresaMorada1") IsNot Nothing Then
                    Tabela.EmpresaMorada1 = CStr(dt.Rows.Find("EmpresaMorada1")(1))
                End If

                If dt.Rows.Find("EmpresaMorada2") IsNot Nothing Then
                    Tabela.EmpresaMorada2 = CStr(dt.Rows.Find("EmpresaMorada2")(1))
                End If

                If dt.Rows.Find("EmpresaCodigoPostal") IsNot Nothing Then
                    Tabela.EmpresaCodigoPostal = CStr(dt.Rows.Find("EmpresaCodigoPostal")(1))
                End If

                If dt.Rows.Find("EmpresaLocalidade") IsNot Nothing Then
                    Tabela.EmpresaLocalidade = CStr(dt.Rows.Find("EmpresaLocalidade")(1))
                End If

                If dt.Rows.Find("EmpresaPais") IsNot Nothing Then
                    Tabela.EmpresaPais = CStr(dt.Rows.Find("EmpresaPais")(1))
                End If

                ' Preset to an empty list for the same reason as the account lists, so a missing
                ' key does not leave Nothing.
                Tabela.ImpressaoEspLevDireto = New List(Of String)
                If dt.Rows.Find("ImpressaoEspLevDireto") IsNot Nothing Then
                    ' The text is lowercased before splitting, so "Abc;DEF" reads back as
                    ' {"abc","def"}, and any comparison against these entries sees lowercase text.
                    Tabela.ImpressaoEspLevDireto = dt.Rows.Find("ImpressaoEspLevDireto")(1).ToString.ToLower.Split(";").ToList
                End If

                If dt.Rows.Find("PastaTabelas") IsNot Nothing Then
                    Tabela.PastaTabelas = CStr(dt.Rows.Find("PastaTabelas")(1))
                End If

                If dt.Rows.Find("PastaAnexos") IsNot Nothing Then
                    Tabela.PastaAnexos = CStr(dt.Rows.Find("PastaAnexos")(1))
                End If

                ' Unlike the other lists, this one is not preset, so it keeps its constructed
                ' value when the key is absent. When the key is present, it is lowercased and
                ' split like ImpressaoEspLevDireto.
                If dt.Rows.Find("AprovacaoFreteClienteContas") IsNot Nothing Then
                    Tabela.AprovacaoFreteClienteContas = dt.Rows.Find("AprovacaoFreteClienteContas")(1).ToString.ToLower.Split(";").ToList
                End If


            End If
        End Using
        ' Returned even when ver_Configuracoes yields no rows. In that case the preset lists are
        ' empty and every other property is as clsParametros constructs it.
        Return Tabela
    End Function

    Public Function Ficha(ByVal Propriedade As String) As clsConfiguracao
        Dim umConfiguracao As clsConfiguracao = Nothing
        Using cmd = defaultDB.GetStoredProcCommand("ver_Configuracao")

            ' @Propriedade
            defaultDB.AddInParameter(cmd, "Propriedade", System.Data.DbType.String, Propriedade)

            Using drResultados As IDataReader = defaultDB.ExecuteReader(cmd)
                If Not drResultados Is Nothing Then
                    If drResultados.Read Then
                        umConfiguracao = New clsConfiguracao

                        ' Propriedade
                        umConfiguracao.Propriedade = CStr(IIf(drResultados("Propriedade") Is DBNull.Value, Nothing, drResultados("Propriedade")))

                        ' Valor
                        umConfiguracao.Valor = CStr(IIf(drResultados("Valor") Is DBNull.Value, Nothing, drResultados("Valor")))
                    End If
                End If
            End Using
        End Using
        Return umConfiguracao
    End Function

End Class
