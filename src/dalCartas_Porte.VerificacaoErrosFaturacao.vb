' Wraps four stored procedures on the inherited defaultDB object to list waybill records for
' verification, list waybills flagged with billing errors, mark one of those as checked, and fetch
' the waybills still to be billed on a given day. The two list methods share one pattern: open a
' reader, copy each row's columns into a fresh object with DBNull turned into Nothing, and append
' it to a list. An item returned by ver_Cartas_Porte_Erro_Faturacao carries the Carta_Porte and
' Serie values that Registar_Cartas_Porte_Erro_Faturacao_Verificado sends. The methods keep no
' state of their own between calls, and each creates and disposes its own command.
Imports Classes

Partial Public Class dalCartas_Porte
    Inherits dalBase

    ''' <summary>
    ''' Builds one clsCartas_Porte per row that Ver_Cartas_Porte_Verificar_Empresa returns for the
    ''' date range and company. Whether the range bounds are inclusive is decided by the procedure,
    ''' not here. No rows, or a Nothing reader, give an empty list rather than Nothing.
    ''' </summary>
    Public Function Lista_Em_Falta_Verificar(ByVal Data_Inicio As Date, ByVal Data_Fim As Date, ByVal Empresa As String) As List(Of clsCartas_Porte)

        Dim res As New List(Of clsCartas_Porte)

        Using cmd As Common.DbCommand = defaultDB.GetStoredProcCommand("Ver_Cartas_Porte_Verificar_Empresa")

            ' Parameters are bound by name, so these strings must match the procedure's parameter
            ' names exactly.
            defaultDB.AddInParameter(cmd, "Data_Inicio", DbType.DateTime, Data_Inicio)
            defaultDB.AddInParameter(cmd, "Data_Fim", DbType.DateTime, Data_Fim)
            defaultDB.AddInParameter(cmd, "Empresa", DbType.String, Empresa)

            ' Nesting the reader's Using inside the command's Using disposes the reader before its
            ' command.
            Using reader As IDataReader = defaultDB.ExecuteReader(cmd)
                If reader IsNot Nothing Then

                    ' One object is created before the loop and replaced right after each Add.
                    ' Without that replacement every list entry would point to the same instance,
                    ' and all of them would show the last row's values.
                    Dim umaActividade As New clsCartas_Porte
                    While reader.Read

                        ' IIf evaluates both branches every time, so ToString runs even on a null
                        ' ID; DBNull.ToString gives an empty string, so this does not throw. ID is
                        ' the only column turned into a string here; every other column is
                        ' assigned as the raw Object IIf returns. Conversion to each property's
                        ' type therefore happens at assignment, and Nothing becomes the type's
                        ' default (for example 0) if the property is a value type.
                        umaActividade.ID = IIf(reader("ID") Is DBNull.Value, Nothing, reader("ID").ToString)
                        ' Columns are read by name, so a column missing from the procedure's
                        ' result set makes the lookup fail with an exception and stops the whole
                        ' listing.
                        umaActividade.Carta_Porte = IIf(reader("Carta_Porte") Is DBNull.Value, Nothing, reader("Carta_Porte"))
                        umaActividade.Serie = IIf(reader("Serie") Is DBNull.Value, Nothing, reader("Serie"))
                        umaActividade.Utilizador = IIf(reader("Utilizador") Is DBNull.Value, Nothing, reader("Utilizador"))
                        umaActividade.Cliente = IIf(reader("Cliente") Is DBNull.Value, Nothing, reader("Cliente"))
                        umaActividade.Servico = IIf(reader("Servico") Is DBNull.Value, Nothing, reader("Servico"))
                        umaActividade.De = IIf(reader("De") Is DBNull.Value, Nothing, reader("De"))
                        umaActividade.NomeRemetente = IIf(reader("NomeRemetente") Is DBNull.Value, Nothing, reader("NomeRemetente"))
                        umaActividade.TelefoneRemetente = IIf(reader("TelefoneRemetente") Is DBNull.Value, Nothing, reader("TelefoneRemetente"))
                        umaActividade.Morada1Remetente = IIf(reader("Morada1Remetente") Is DBNull.Value, Nothing, reader("Morada1Remetente"))
                        umaActividade.Morada2Remetente = IIf(reader("Morada2Remetente") Is DBNull.Value, Nothing, reader("Morada2Remetente"))
                        umaActividade.CodigoPostalRemetente = IIf(reader("CodigoPostalRemetente") Is DBNull.Value, Nothing, reader("CodigoPostalRemetente"))
                        umaActividade.CidadeRemetente = IIf(reader("CidadeRemetente") Is DBNull.Value, Nothing, reader("CidadeRemetente"))
                        umaActividade.PaisRemetente = IIf(reader("PaisRemetente") Is DBNull.Value, Nothing, reader("PaisRemetente"))
                        umaActividade.USA_EstadoRemetente = IIf(reader("USA_EstadoRemetente") Is DBNull.Value, Nothing, reader("USA_EstadoRemetente"))
                        umaActividade.Para = IIf(reader("Para") Is DBNull.Value, Nothing, reader("Para"))
                        umaActividade.NomeDestinatario = IIf(reader("NomeDestinatario") Is DBNull.Value, Nothing, reader("NomeDestinatario"))
                        umaActividade.TelefoneDestinatario = IIf(reader("TelefoneDestinatario") Is DBNull.Value, Nothing, reader("TelefoneDestinatario"))
                        umaActividade.Morada1Destinatario = IIf(reader("Morada1Destinatario") Is DBNull.Value, Nothing, reader("Morada1Destinatario"))
                        umaActividade.Morada2Destinatario = IIf(reader("Morada2Destinatario") Is DBNull.Value, Nothing, reader("Morada2Destinatario"))
                        umaActividade.CodigoPostalDestinatario = IIf(reader("CodigoPostalDestinatario") Is DBNull.Value, Nothing, reader("CodigoPostalDestinatario"))
                        umaActividade.CidadeDestinatario = IIf(reader("CidadeDestinatario") Is DBNull.Value, Nothing, reader("CidadeDestinatario"))
                        umaActividade.PaisDestinatario = IIf(reader("PaisDestinatario") Is DBNull.Value, Nothing, reader("PaisDestinatario"))
                        umaActividade.USA_EstadoDestinatario = IIf(reader("USA_EstadoDestinatario") Is DBNull.Value, Nothing, reader("USA_EstadoDestinatario"))
                        umaActividade.Tipo_Destinatario = IIf(reader("Tipo_Destinatario") Is DBNull.Value, Nothing, reader("Tipo_Destinatario"))
                        umaActividade.Contra_Reembolso = IIf(reader("Contra_Reembolso") Is DBNull.Value, Nothing, reader("Contra_Reembolso"))
                        umaActividade.Valor = IIf(reader("Valor") Is DBNull.Value, Nothing, reader("Valor"))
                        umaActividade.Contra_Reembolso_Valor = IIf(reader("Contra_Reembolso_Valor") Is DBNull.Value, Nothing, reader("Contra_Reembolso_Valor"))
                        umaActividade.Contra_Reembolso_Percentagem = IIf(reader("Contra_Reembolso_Percentagem") Is DBNull.Value, Nothing, reader("Contra_Reembolso_Percentagem"))
                        umaActividade.paga_observacoes = IIf(reader("paga_observacoes") Is DBNull.Value, Nothing, reader("paga_observacoes"))
                        umaActividade.Empresa_Externa = IIf(reader("Empresa_Externa") Is DBNull.Value, Nothing, reader("Empresa_Externa"))
                        umaActividade.Num_Carta_Porte_Ext = IIf(reader("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, reader("Num_Carta_Porte_Ext"))
                        umaActividade.Servico_Ext = IIf(reader("Servico_Ext") Is DBNull.Value, Nothing, reader("Servico_Ext"))
                        umaActividade.Total_Pacotes = IIf(reader("Total_Pacotes") Is DBNull.Value, Nothing, reader("Total_Pacotes"))
                        umaActividade.Total_Kgs = IIf(reader("Total_Kgs") Is DBNull.Value, Nothing, reader("Total_Kgs"))
                        umaActividade.Relacao = IIf(reader("Relacao") Is DBNull.Value, Nothing, reader("Relacao"))
                        umaActividade.Taxa_Combustivel = IIf(reader("Taxa_Combustivel") Is DBNull.Value, Nothing, reader("Taxa_Combustivel"))
                        umaActividade.Taxa_Combustivel_Desconto = IIf(reader("Taxa_Combustivel_Desconto") Is DBNull.Value, Nothing, reader("Taxa_Combustivel_Desconto"))
                        umaActividade.Total = IIf(reader("Total") Is DBNull.Value, Nothing, reader("Total"))
                        umaActividade.Data = IIf(reader("Data") Is DBNull.Value, Nothing, reader("Data"))
                        umaActividade.Estado = IIf(reader("Estado") Is DBNull.Value, Nothing, reader("Estado"))
                        umaActividade.Hora_Fecho = IIf(reader("Hora_Fecho") Is DBNull.Value, Nothing, reader("Hora_Fecho"))
                        umaActividade.validacao = IIf(reader("validacao") Is DBNull.Value, Nothing, reader("validacao"))
                        umaActividade.Tipo = IIf(reader("Tipo") Is DBNull.Value, Nothing, reader("Tipo"))
                        umaActividade.Pri_NumDoc = IIf(reader("Pri_NumDoc") Is DBNull.Value, Nothing, reader("Pri_NumDoc"))
                        umaActividade.Pri_TipoDoc = IIf(reader("Pri_TipoDoc") Is DBNull.Value, Nothing, reader("Pri_TipoDoc"))
                        umaActividade.Pri_Serie = IIf(reader("Pri_Serie") Is DBNull.Value, Nothing, reader("Pri_Serie"))
                        umaActividade.Pri_Filial = IIf(reader("Pri_Filial") Is DBNull.Value, Nothing, reader("Pri_Filial"))
                        umaActividade.Tipo_Pacote = IIf(reader("Tipo_Pacote") Is DBNull.Value, Nothing, reader("Tipo_Pacote"))
                        umaActividade.Pedido_Documento = IIf(reader("Pedido_Documento") Is DBNull.Value, Nothing, reader("Pedido_Documento"))
                        umaActividade.Pedido_Documento_Observacoes = IIf(reader("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, reader("Pedido_Documento_Observacoes"))
                        umaActividade.Forma_Irregular = IIf(reader("Forma_Irregular") Is DBNull.Value, Nothing, reader("Forma_Irregular"))
                        umaActividade.Valor_Forma_Irregular = IIf(reader("Valor_Forma_Irregular") Is DBNull.Value, Nothing, reader("Valor_Forma_Irregular"))
                        umaActividade.Seguro = IIf(reader("Seguro") Is DBNull.Value, Nothing, reader("Seguro"))
                        umaActividade.Valor_Mercadoria = IIf(reader("Valor_Mercadoria") Is DBNull.Value, Nothing, reader("Valor_Mercadoria"))
                        umaActividade.Seguro_Valor = IIf(reader("Seguro_Valor") Is DBNull.Value, Nothing, reader("Seguro_Valor"))
                        umaActividade.Seguro_Desconto = IIf(reader("Seguro_Desconto") Is DBNull.Value, Nothing, reader("Seguro_Desconto"))
                        umaActividade.Recolha_Entrega = IIf(reader("Recolha_Entrega") Is DBNull.Value, Nothing, reader("Recolha_Entrega"))
                        umaActividade.Recolha_Pacotes = IIf(reader("Recolha_Pacotes") Is DBNull.Value, Nothing, reader("Recolha_Pacotes"))

                        ' The filled object is added first and only then replaced, so the list
                        ' keeps the completed row.
                        res.Add(umaActividade)
                        umaActividade = New clsCartas_Porte


                    End While
                End If
            End Using

        End Using

        ' Returned after both Using blocks close, so the caller never holds an open reader or
        ' connection resource from this method.
        Return res

    End Function

    ''' <summary>
    ''' Takes no filter: the procedure alone chooses which waybills count as having billing errors.
    ''' Each row becomes a clsCarta_Porte_Erro_Faturacao built from ten columns, and an empty or
    ''' Nothing reader yields an empty list.
    ''' </summary>
    Public Function ver_Cartas_Porte_Erro_Faturacao() As List(Of clsCarta_Porte_Erro_Faturacao)

        Dim res As New List(Of clsCarta_Porte_Erro_Faturacao)
        Dim retBool As Boolean = False

        Using cmd As Common.DbCommand = defaultDB.GetStoredProcCommand("ver_Cartas_Porte_Erro_Faturacao")

            Using reader As IDataReader = defaultDB.ExecuteReader(cmd)
                If reader IsNot Nothing Then

                    ' Same create, fill, add, replace cycle as in Lista_Em_Falta_Verificar, so
                    ' each list entry is a distinct instance.
                    Dim uma_Carta_Porte_Erro_Faturacao As New clsCarta_Porte_Erro_Faturacao
                    While reader.Read

                        ' Each column is read twice, once for the DBNull test and once for the
                        ' value. A null becomes Nothing, and the value keeps the type the provider
                        ' returned until it is converted on assignment to the property.
                        uma_Carta_Porte_Erro_Faturacao.Carta_Porte = IIf(reader("Carta_Porte") Is DBNull.Value, Nothing, reader("Carta_Porte"))
                        uma_Carta_Porte_Erro_Faturacao.Serie = IIf(reader("Serie") Is DBNull.Value, Nothing, reader("Serie"))
                        uma_Carta_Porte_Erro_Faturacao.Utilizador = IIf(reader("Utilizador") Is DBNull.Value, Nothing, reader("Utilizador"))
                        uma_Carta_Porte_Erro_Faturacao.Cliente = IIf(reader("Cliente") Is DBNull.Value, Nothing, reader("Cliente"))
                        uma_Carta_Porte_Erro_Faturacao.Nome = IIf(reader("Nome") Is DBNull.Value, Nothing, reader("Nome"))
                        uma_Carta_Porte_Erro_Faturacao.Servico = IIf(reader("Servico") Is DBNull.Value, Nothing, reader("Servico"))
                        uma_Carta_Porte_Erro_Faturacao.NomeDestinatario = IIf(reader("NomeDestinatario") Is DBNull.Value, Nothing, reader("NomeDestinatario"))
                        uma_Carta_Porte_Erro_Faturacao.CidadeDestinatario = IIf(reader("CidadeDestinatario") Is DBNull.Value, Nothing, reader("CidadeDestinatario"))
                        uma_Carta_Porte_Erro_Faturacao.Seguimento_Observacoes = IIf(reader("Seguimento_Observacoes") Is DBNull.Value, Nothing, reader("Seguimento_Observacoes"))
                        uma_Carta_Porte_Erro_Faturacao.Data = IIf(reader("Data") Is DBNull.Value, Nothing, reader("Data"))

                        ' Added before replacement, so the entry keeps this row's values after the
                        ' variable points to a new object.
                        res.Add(uma_Carta_Porte_Erro_Faturacao)
                        uma_Carta_Porte_Erro_Faturacao = New clsCarta_Porte_Erro_Faturacao

                    End While
                End If
            End Using
        End Using

        Return res
    End Function

    ''' <summary>
    ''' Identifies one waybill by the Carta_Porte and Serie pair and asks the procedure to record it
    ''' as checked. Any other fields of the passed object are ignored.
    ''' </summary>
    Public Sub Registar_Cartas_Porte_Erro_Faturacao_Verificado(ByVal umaCarta_Porte As clsCarta_Porte_Erro_Faturacao)

        Using cmd As Common.DbCommand = defaultDB.GetStoredProcCommand("Registar_Cartas_Porte_Erro_Faturacao_Verificado")

            ' Carta_Porte is sent as Int32 and Serie as String, so both must convert to those
            ' DbTypes when the command runs.
            defaultDB.AddInParameter(cmd, "Carta_Porte", DbType.Int32, umaCarta_Porte.Carta_Porte)
            defaultDB.AddInParameter(cmd, "Serie", DbType.String, umaCarta_Porte.Serie)

            ' The scalar result is discarded. The call is made only for its effect, and the caller
            ' gets no indication of whether any row matched.
            defaultDB.ExecuteScalar(cmd)
        End Using
    End Sub

    ''' <summary>
    ''' Returns the first column of every row as a string, in the order the procedure returns them.
    ''' </summary>
    Public Function Cartas_Porte_Faturar(ByVal Dia As Date) As List(Of String)

        Dim res As New List(Of String)

        Using cmd As Common.DbCommand = defaultDB.GetStoredProcCommand("Ver_Cartas_Porte_Por_Faturar")

            ' Sent as DbType.Date, unlike the DateTime parameters above, so the value is passed as
            ' a date-only type.
            defaultDB.AddInParameter(cmd, "Dia", DbType.Date, Dia)

            ' ExecuteDataSet loads every row into memory before the loop starts. Only the first
            ' table is read, so the procedure must return at least one result set, or Tables(0)
            ' fails.
            For Each row As DataRow In defaultDB.ExecuteDataSet(cmd).Tables(0).Rows
                ' CStr on a DBNull throws InvalidCastException, so a null in the first column
                ' stops the method.
                res.Add(CStr(row(0)))
            Next
        End Using

        ' An empty list means the procedure returned no rows for that day.
        Return res
    End Function
End Class
