' Runs SQL Server stored procedures that read billing and history data for clsCartas_Porte
' records, plus one that closes a client's day. Lista_Faturacao_Recolhas fills a DataSet through a
' SqlDataAdapter and passes it to ListaFaturacaoRecolhasCarregarDados. That method builds one
' clsCartas_Porte per row of the first table and attaches rows of the second table as
' clsCP_Pacotes, matched on Carta_Porte and Serie. ListaFaturacaoCarregarDados does the same for a
' three-table result and also attaches extras from the third table. The history methods and
' Abertas go through DALConn.defaultDB and return the first result table, while Fechar_Dia opens
' its own connection and returns nothing.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports Classes


Partial Public Class dalCartas_Porte
	Inherits dalBase

	''' <summary>
	''' The two dates are sent unchanged to Ver_CP_Faturacao_Recolhas, so whether the range includes
	''' DataFim is decided by the procedure. The result holds one clsCartas_Porte per pickup row,
	''' each with its packages attached.
	''' </summary>
	Public Function Lista_Faturacao_Recolhas(ByVal DataInicio As Date, ByVal DataFim As Date) As List(Of clsCartas_Porte)

		' The DataSet is disconnected, so it stays readable after the connection closes. Mapping
		' runs inside this Using, before the DataSet is disposed.
		Using ds As New DataSet
			Using SQL_Conn As New SqlConnection(DALConn.StringCnn)
				SQL_Conn.Open()

				' The connection is already open, so Fill leaves it open, and the inner Using
				' closes it once the data is loaded.
				Using da As New SqlDataAdapter("Ver_CP_Faturacao_Recolhas", SQL_Conn)
					da.SelectCommand.CommandType = CommandType.StoredProcedure
					da.SelectCommand.Parameters.AddWithValue("@DataInicio", DataInicio)
					da.SelectCommand.Parameters.AddWithValue("@DataFim", DataFim)
					' Fill adds one DataTable per result set the procedure returns, in order. The
					' mapper needs exactly two tables and returns an empty list for any other
					' count.
					da.Fill(ds)
				End Using
			End Using

			Return ListaFaturacaoRecolhasCarregarDados(ds)
		End Using

	End Function

	''' <summary>
	''' No return type is declared, so callers receive the List(Of clsCartas_Porte) typed as Object.
	''' </summary>
	Private Function ListaFaturacaoCarregarDados(ByVal Dados As DataSet)

		Dim lista As New List(Of clsCartas_Porte)

		' A Nothing DataSet or any table count other than three gives an empty list rather than an
		' exception. Table 0 holds the notes, table 1 the packages and table 2 the extras.
		If Not Dados Is Nothing AndAlso Dados.Tables.Count = 3 Then

			For Each dr As DataRow In Dados.Tables(0).Rows
				Dim r As New clsCartas_Porte
				' ID is the only column turned into a string here. Every other column is assigned
				' as returned, and conversion to the property type is left to Visual Basic's
				' implicit conversion.
				r.ID = If(dr("ID") Is DBNull.Value, Nothing, dr("ID").ToString)
				r.Carta_Porte = If(dr("Carta_Porte") Is DBNull.Value, Nothing, dr("Carta_Porte"))
				r.Serie = If(dr("Serie") Is DBNull.Value, Nothing, dr("Serie"))
				r.Utilizador = If(dr("Utilizador") Is DBNull.Value, Nothing, dr("Utilizador"))
				r.Cliente = If(dr("Cliente") Is DBNull.Value, Nothing, dr("Cliente"))
				r.Servico = If(dr("Servico") Is DBNull.Value, Nothing, dr("Servico"))
				r.De = If(dr("De") Is DBNull.Value, Nothing, dr("De"))
				r.NomeRemetente = If(dr("NomeRemetente") Is DBNull.Value, Nothing, dr("NomeRemetente"))
				r.TelefoneRemetente = If(dr("TelefoneRemetente") Is DBNull.Value, Nothing, dr("TelefoneRemetente"))
				r.Morada1Remetente = If(dr("Morada1Remetente") Is DBNull.Value, Nothing, dr("Morada1Remetente"))
				r.Morada2Remetente = If(dr("Morada2Remetente") Is DBNull.Value, Nothing, dr("Morada2Remetente"))
				r.CodigoPostalRemetente = If(dr("CodigoPostalRemetente") Is DBNull.Value, Nothing, dr("CodigoPostalRemetente"))
				r.CidadeRemetente = If(dr("CidadeRemetente") Is DBNull.Value, Nothing, dr("CidadeRemetente"))
				r.PaisRemetente = If(dr("PaisRemetente") Is DBNull.Value, Nothing, dr("PaisRemetente"))
				r.USA_EstadoRemetente = If(dr("USA_EstadoRemetente") Is DBNull.Value, Nothing, dr("USA_EstadoRemetente"))
				r.Para = If(dr("Para") Is DBNull.Value, Nothing, dr("Para"))
				r.NomeDestinatario = If(dr("NomeDestinatario") Is DBNull.Value, Nothing, dr("NomeDestinatario"))
				r.TelefoneDestinatario = If(dr("TelefoneDestinatario") Is DBNull.Value, Nothing, dr("TelefoneDestinatario"))
				r.Morada1Destinatario = If(dr("Morada1Destinatario") Is DBNull.Value, Nothing, dr("Morada1Destinatario"))
				r.Morada2Destinatario = If(dr("Morada2Destinatario") Is DBNull.Value, Nothing, dr("Morada2Destinatario"))
				r.CodigoPostalDestinatario = If(dr("CodigoPostalDestinatario") Is DBNull.Value, Nothing, dr("CodigoPostalDestinatario"))
				r.CidadeDestinatario = If(dr("CidadeDestinatario") Is DBNull.Value, Nothing, dr("CidadeDestinatario"))
				r.PaisDestinatario = If(dr("PaisDestinatario") Is DBNull.Value, Nothing, dr("PaisDestinatario"))
				r.USA_EstadoDestinatario = If(dr("USA_EstadoDestinatario") Is DBNull.Value, Nothing, dr("USA_EstadoDestinatario"))
				r.Tipo_Destinatario = If(dr("Tipo_Destinatario") Is DBNull.Value, Nothing, dr("Tipo_Destinatario"))
				r.Contra_Reembolso = If(dr("Contra_Reembolso") Is DBNull.Value, Nothing, dr("Contra_Reembolso"))
				r.Valor = If(dr("Valor") Is DBNull.Value, Nothing, dr("Valor"))
				r.Contra_Reembolso_Valor = If(dr("Contra_Reembolso_Valor") Is DBNull.Value, Nothing, dr("Contra_Reembolso_Valor"))
				r.Contra_Reembolso_Percentagem = If(dr("Contra_Reembolso_Percentagem") Is DBNull.Value, Nothing, dr("Contra_Reembolso_Percentagem"))
				r.paga_observacoes = If(dr("paga_observacoes") Is DBNull.Value, Nothing, dr("paga_observacoes"))
				r.Empresa_Externa = If(dr("Empresa_Externa") Is DBNull.Value, Nothing, dr("Empresa_Externa"))
				r.Num_Carta_Porte_Ext = If(dr("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, dr("Num_Carta_Porte_Ext"))
				r.Servico_Ext = If(dr("Servico_Ext") Is DBNull.Value, Nothing, dr("Servico_Ext"))
				r.Total_Pacotes = If(dr("Total_Pacotes") Is DBNull.Value, Nothing, dr("Total_Pacotes"))
				r.Total_Kgs = If(dr("Total_Kgs") Is DBNull.Value, Nothing, dr("Total_Kgs"))
				r.Relacao = If(dr("Relacao") Is DBNull.Value, Nothing, dr("Relacao"))
				r.Taxa_Combustivel = If(dr("Taxa_Combustivel") Is DBNull.Value, Nothing, dr("Taxa_Combustivel"))
				r.Taxa_Combustivel_Desconto = If(dr("Taxa_Combustivel_Desconto") Is DBNull.Value, Nothing, dr("Taxa_Combustivel_Desconto"))
				r.Total = If(dr("Total") Is DBNull.Value, Nothing, dr("Total"))
				r.Data = If(dr("Data") Is DBNull.Value, Nothing, dr("Data"))
				r.Estado = If(dr("Estado") Is DBNull.Value, Nothing, dr("Estado"))
				r.Hora_Fecho = If(dr("Hora_Fecho") Is DBNull.Value, Nothing, dr("Hora_Fecho"))
				r.validacao = If(dr("validacao") Is DBNull.Value, Nothing, dr("validacao"))
				r.Tipo = If(dr("Tipo") Is DBNull.Value, Nothing, dr("Tipo"))
				r.Pri_NumDoc = If(dr("Pri_NumDoc") Is DBNull.Value, Nothing, dr("Pri_NumDoc"))
				r.Pri_TipoDoc = If(dr("Pri_TipoDoc") Is DBNull.Value, Nothing, dr("Pri_TipoDoc"))
				r.Pri_Serie = If(dr("Pri_Serie") Is DBNull.Value, Nothing, dr("Pri_Serie"))
				r.Pri_Filial = If(dr("Pri_Filial") Is DBNull.Value, Nothing, dr("Pri_Filial"))
				r.Tipo_Pacote = If(dr("Tipo_Pacote") Is DBNull.Value, Nothing, dr("Tipo_Pacote"))
				r.Pedido_Documento = If(dr("Pedido_Documento") Is DBNull.Value, Nothing, dr("Pedido_Documento"))
				r.Pedido_Documento_Observacoes = If(dr("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, dr("Pedido_Documento_Observacoes"))
				r.Forma_Irregular = If(dr("Forma_Irregular") Is DBNull.Value, Nothing, dr("Forma_Irregular"))
				r.Valor_Forma_Irregular = If(dr("Valor_Forma_Irregular") Is DBNull.Value, Nothing, dr("Valor_Forma_Irregular"))
				r.Seguro = If(dr("Seguro") Is DBNull.Value, Nothing, dr("Seguro"))
				r.Valor_Mercadoria = If(dr("Valor_Mercadoria") Is DBNull.Value, Nothing, dr("Valor_Mercadoria"))
				r.Seguro_Valor = If(dr("Seguro_Valor") Is DBNull.Value, Nothing, dr("Seguro_Valor"))
				r.Seguro_Desconto = If(dr("Seguro_Desconto") Is DBNull.Value, Nothing, dr("Seguro_Desconto"))
				r.Recolha_Entrega = If(dr("Recolha_Entrega") Is DBNull.Value, Nothing, dr("Recolha_Entrega"))
				r.Recolha_Pacotes = If(dr("Recolha_Pacotes") Is DBNull.Value, Nothing, dr("Recolha_Pacotes"))
				' PrecoManual, PrecoManualFornecedor and PrecoManualTaxaCombustivel fall back to
				' the literal 0 when the column is DBNull, instead of Nothing.
				r.PrecoManual = If(dr("PrecoManual") Is DBNull.Value, 0, dr("PrecoManual"))
				r.ReferenciaCliente = If(dr("ReferenciaCliente") Is DBNull.Value, Nothing, dr("ReferenciaCliente"))
				' CodigoAT and CentroCustos pass through DALConn.NullValueString instead of the
				' inline DBNull test used for the other columns.
				r.CodigoAT = DALConn.NullValueString(dr("CodigoAT"))
				r.CentroCustos = DALConn.NullValueString(dr("CentroCustos"))
				r.PrecoManualFornecedor = If(dr("PrecoManualFornecedor") Is DBNull.Value, 0, dr("PrecoManualFornecedor"))
				r.PrecoManualTaxaCombustivel = If(dr("PrecoManualTaxaCombustivel") Is DBNull.Value, 0, dr("PrecoManualTaxaCombustivel"))
				lista.Add(r)
			Next

			' Começamos por isolar as linhas de pacotes numa lista

			Dim lista_cpp As New List(Of clsCP_Pacotes)

			' Package rows are collected once, before any note is processed, so each note below
			' filters this in-memory list instead of the DataTable.
			For Each dr As DataRow In Dados.Tables(1).Rows
				Dim cpp As New clsCP_Pacotes
				cpp.Carta_Porte = If(dr("Carta_Porte") Is DBNull.Value, Nothing, dr("Carta_Porte"))
				cpp.Serie = If(dr("Serie") Is DBNull.Value, Nothing, dr("Serie"))
				cpp.Id_Pacote = If(dr("Id_Pacote") Is DBNull.Value, Nothing, dr("Id_Pacote"))
				cpp.Tipo_Pacote = If(dr("Tipo_Pacote") Is DBNull.Value, Nothing, dr("Tipo_Pacote"))
				cpp.Descricao = If(dr("Descricao") Is DBNull.Value, Nothing, dr("Descricao"))
				cpp.Peso = If(dr("Peso") Is DBNull.Value, Nothing, dr("Peso"))
				cpp.Comprimento = If(dr("Comprimento") Is DBNull.Value, Nothing, dr("Comprimento"))
				cpp.Largura = If(dr("Largura") Is DBNull.Value, Nothing, dr("Largura"))
				cpp.Altura = If(dr("Altura") Is DBNull.Value, Nothing, dr("Altura"))
				cpp.Preco = If(dr("Preco") Is DBNull.Value, Nothing, dr("Preco"))
				cpp.PesoV = If(dr("PesoV") Is DBNull.Value, Nothing, dr("PesoV"))
				lista_cpp.Add(cpp)
			Next

			' Atribuimos os pacotes e extras a uma carta porte
			For Each cp In lista
				' Both keys must match, so the same Carta_Porte number in two different series
				' never shares packages. A note with no matching rows gets an empty list, not
				' Nothing. Each note scans the whole package list, so the work grows with notes
				' times packages.
				cp.Pacotes = lista_cpp.Select(Function(x) x).Where(Function(cpp) cpp.Carta_Porte = cp.Carta_Porte AndAlso cpp.Serie = cp.Serie).ToList
				' Extras are read straight from table 2 with late binding, and the table's NumDoc
				' column is compared with the note's Carta_Porte. For example, a note with Serie
				' "A" and Carta_Porte 10 receives every extras row whose Serie is "A" and NumDoc
				' is 10, each copied into a new CartaPorteExtra.
				cp.Extras = Dados.Tables(2).Rows.Cast(Of Object).Where(Function(x) x("Serie") = cp.Serie AndAlso x("NumDoc") = cp.Carta_Porte).Select(Function(x) New CartaPorteExtra With {
					.Extra = x("Extra"),
					.Descricao = x("Descricao"),
					.Valor = x("Valor"),
					.ValorFornecedor = x("ValorFornecedor"),
					.TaxaCombustivel = x("TaxaCombustivel")
				}).ToList
			Next
		End If

		Return lista

	End Function

	''' <summary>
	''' Maps the pickup result sets into notes, each with its package rows attached.
	''' </summary>
	Private Function ListaFaturacaoRecolhasCarregarDados(ByVal Dados As DataSet)

		Dim lista As New List(Of clsCartas_Porte)

		' Two tables are expected here: table 0 holds the pickups and table 1 their packages. Any
		' other shape, or Nothing, returns an empty list.
		If Not Dados Is Nothing AndAlso Dados.Tables.Count = 2 Then

			For Each dr As DataRow In Dados.Tables(0).Rows
				Dim r As New clsCartas_Porte
				r.ID = If(dr("ID") Is DBNull.Value, Nothing, dr("ID").ToString)
				r.Cliente = If(dr("Cliente") Is DBNull.Value, Nothing, dr("Cliente"))
				r.Servico = If(dr("Servico") Is DBNull.Value, Nothing, dr("Servico"))
				' Pickup columns are renamed onto the note's sender fields. Contacto goes to De,
				' and Nome and the address columns go to the Remetente properties, so pickups and
				' regular notes can share clsCartas_Porte.
				r.De = If(dr("Contacto") Is DBNull.Value, Nothing, dr("Contacto"))
				r.NomeRemetente = If(dr("Nome") Is DBNull.Value, Nothing, dr("Nome"))
				r.Morada1Remetente = If(dr("Morada1") Is DBNull.Value, Nothing, dr("Morada1"))
				r.Morada2Remetente = If(dr("Morada2") Is DBNull.Value, Nothing, dr("Morada2"))
				r.CodigoPostalRemetente = If(dr("CodigoPostal") Is DBNull.Value, Nothing, dr("CodigoPostal"))
				r.CidadeRemetente = If(dr("Cidade") Is DBNull.Value, Nothing, dr("Cidade"))
				r.PaisRemetente = If(dr("Pais") Is DBNull.Value, Nothing, dr("Pais"))

				r.Num_Carta_Porte_Ext = If(dr("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, dr("Num_Carta_Porte_Ext"))
				' Num_Carta_Porte_Ext also fills Carta_Porte, because Carta_Porte is the key used
				' below to attach packages.
				r.Carta_Porte = If(dr("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, dr("Num_Carta_Porte_Ext"))
				' Every pickup gets the fixed series "RF", and so does every package row below.
				' Matching on Serie therefore always succeeds, and the attachment reduces to
				' Carta_Porte equality.
				r.Serie = "RF"
				r.Total_Pacotes = If(dr("Total_Pacotes") Is DBNull.Value, Nothing, dr("Total_Pacotes"))
				' The pickup's Peso column feeds Total_Kgs, and its M3 column feeds Relacao.
				r.Total_Kgs = If(dr("Peso") Is DBNull.Value, Nothing, dr("Peso"))
				r.Relacao = If(dr("M3") Is DBNull.Value, Nothing, dr("M3"))
				r.Data = If(dr("Data") Is DBNull.Value, Nothing, dr("Data"))
				r.Estado = If(dr("Estado") Is DBNull.Value, Nothing, dr("Estado"))
				r.Pedido_Documento_Observacoes = If(dr("Observacoes") Is DBNull.Value, Nothing, dr("Observacoes"))
				r.ReferenciaCliente = If(dr("ReferenciaCliente") Is DBNull.Value, Nothing, dr("ReferenciaCliente"))

				lista.Add(r)
			Next

			' Começamos por isolar as linhas de pacotes numa lista

			Dim lista_cpp As New List(Of clsCP_Pacotes)

			' Package rows carry no series of their own. They are keyed only by
			' Num_Carta_Porte_Ext, the same column used for the pickup's Carta_Porte.
			For Each dr As DataRow In Dados.Tables(1).Rows
				Dim cpp As New clsCP_Pacotes
				cpp.Carta_Porte = If(dr("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, dr("Num_Carta_Porte_Ext"))
				cpp.Serie = "RF"
				cpp.Tipo_Pacote = If(dr("Tipo_Pacote") Is DBNull.Value, Nothing, dr("Tipo_Pacote"))
				cpp.Peso = If(dr("Peso") Is DBNull.Value, Nothing, dr("Peso"))
				cpp.Comprimento = If(dr("Comprimento") Is DBNull.Value, Nothing, dr("Comprimento"))
				cpp.Largura = If(dr("Largura") Is DBNull.Value, Nothing, dr("Largura"))
				cpp.Altura = If(dr("Altura") Is DBNull.Value, Nothing, dr("Altura"))
				lista_cpp.Add(cpp)
			Next

			For Each cp In lista
				' For example, a pickup whose Num_Carta_Porte_Ext is "X1" becomes Carta_Porte "X1"
				' with Serie "RF". It receives every package row whose Num_Carta_Porte_Ext is
				' "X1", and no extras are loaded for pickups.
				cp.Pacotes = lista_cpp.Where(Function(cpp) cpp.Carta_Porte = cp.Carta_Porte AndAlso cpp.Serie = cp.Serie).ToList
			Next

		End If

		Return lista

	End Function


	''' <summary>
	''' Parameters are added through DALConn.defaultDB without an "@" prefix. Only the first table
	''' of the result is returned, and any further result sets are dropped.
	''' </summary>
	Public Function HistoricoCartaPorte(ByVal Cliente As String, ByVal CartaPorte As String) As DataTable

		Dim dtbRet As DataTable
		' The command is disposed on leaving the Using, but the DataTable that ExecuteDataSet
		' filled stays usable after that.
		Using cont As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Ver_CP_Cliente")
			DALConn.defaultDB.AddInParameter(cont, "Cliente", DbType.String, Cliente)
			DALConn.defaultDB.AddInParameter(cont, "CartaPorte", DbType.String, CartaPorte)
			dtbRet = DALConn.defaultDB.ExecuteDataSet(cont).Tables(0)
		End Using

		Return dtbRet
	End Function

	''' <summary>
	''' Ver_CP_Destinatario receives the client, the date range and the recipient text exactly as
	''' given, so any filtering or wildcard handling is the procedure's.
	''' </summary>
	Public Function HistoricoDestinatario(ByVal Cliente As String, ByVal DataInicio As DateTime, ByVal DataFim As DateTime, ByVal Destinatario As String) As DataTable

		Dim dtbRet As DataTable
		Using cont As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Ver_CP_Destinatario")
			DALConn.defaultDB.AddInParameter(cont, "Cliente", DbType.String, Cliente)
			DALConn.defaultDB.AddInParameter(cont, "DataInicio", DbType.DateTime, DataInicio)
			DALConn.defaultDB.AddInParameter(cont, "DataFim", DbType.DateTime, DataFim)
			DALConn.defaultDB.AddInParameter(cont, "Destinatario", DbType.String, Destinatario)
			dtbRet = DALConn.defaultDB.ExecuteDataSet(cont).Tables(0)
		End Using

		Return dtbRet

	End Function


	''' <summary>
	''' This overload returns the whole date range in one table. The overload below asks the
	''' procedure for a single page.
	''' </summary>
	Public Function Historico(ByVal Cliente As String, ByVal DataInicio As DateTime, ByVal DataFim As DateTime) As DataTable

		Dim dtbRet As DataTable
		Using cont As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Ver_CP_Data_Cliente")
			DALConn.defaultDB.AddInParameter(cont, "Cliente", DbType.String, Cliente)
			DALConn.defaultDB.AddInParameter(cont, "DataInicio", DbType.DateTime, DataInicio)
			DALConn.defaultDB.AddInParameter(cont, "DataFim", DbType.DateTime, DataFim)
			dtbRet = DALConn.defaultDB.ExecuteDataSet(cont).Tables(0)
		End Using

		Return dtbRet

	End Function

	''' <summary>
	''' Pagina and Numero_Registos are Int16, so neither value can exceed 32767. How a page number
	''' maps to rows is decided by Ver_CP_Data_Cliente_Pag.
	''' </summary>
	Public Function Historico(ByVal Cliente As String, ByVal DataInicio As DateTime, ByVal DataFim As DateTime, ByVal Pagina As Int16, ByVal Numero_Registos As Int16) As DataTable

		Dim dtbRet As DataTable
		Using cont As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Ver_CP_Data_Cliente_Pag")
			DALConn.defaultDB.AddInParameter(cont, "Cliente", DbType.String, Cliente)
			DALConn.defaultDB.AddInParameter(cont, "DataInicio", DbType.DateTime, DataInicio)
			DALConn.defaultDB.AddInParameter(cont, "DataFim", DbType.DateTime, DataFim)
			DALConn.defaultDB.AddInParameter(cont, "Pagina", DbType.Int16, Pagina)
			DALConn.defaultDB.AddInParameter(cont, "Numero_Registos", DbType.Int16, Numero_Registos)
			dtbRet = DALConn.defaultDB.ExecuteDataSet(cont).Tables(0)
		End Using

		Return dtbRet

	End Function


	''' <summary>
	''' Ver_CP_Abertas_Cliente takes only the client code and returns its first result table.
	''' </summary>
	Public Function Abertas(ByVal Cliente As String) As DataTable

		Dim dtbRet As DataTable
		Using cont As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Ver_CP_Abertas_Cliente")
			DALConn.defaultDB.AddInParameter(cont, "Cliente", DbType.String, Cliente)
			dtbRet = DALConn.defaultDB.ExecuteDataSet(cont).Tables(0)
		End Using

		Return dtbRet

	End Function

	''' <summary>
	''' Fechar_Dia runs as a non-query, so nothing is returned to the caller, and any error raised
	''' by the procedure reaches the caller as a SqlException.
	''' </summary>
	Public Sub Fechar_Dia(ByVal Cliente As String, ByVal Operador As String)

		Using sql_conn As New SqlConnection(DALConn.StringCnn)
			sql_conn.Open()
			' The command uses the connection opened just above, and both Using blocks close it
			' even when ExecuteNonQuery throws.
			Using comm As New SqlCommand("Fechar_Dia", sql_conn)
				comm.CommandType = CommandType.StoredProcedure

				comm.Parameters.AddWithValue("@Cliente", Cliente)

				comm.Parameters.AddWithValue("@Operador", Operador)

				comm.ExecuteNonQuery()
			End Using
		End Using

	End Sub


End Class
