' Fetches one page of rows from the generic paging procedure Lista_Jq for any table, sort and
' search settings. It packs the result into a clsJQLista holding the page number, record count,
' page count and data rows. The procedure's first column carries the record count.
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data
Imports Transportes.Global.Common

Public Class dalJQLista : Inherits dalBase
    Private Shared MinhaInstancia As dalJQLista

    Public Shared Function GetInstance() As dalJQLista

        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New dalJQLista
        End If
        Return MinhaInstancia
    End Function

    Public Function Lista(ByVal Tabela As String, ByVal Chave As String, ByVal Pagina As Int16, ByVal Tamanho As Int16,
                          ByVal Campo_Ordenacao As String, ByVal Ordem As Boolean, ByVal Pesquisa_Campo As String, ByVal Pesquisa_Texto As String, ByVal Pesquisa_Condicao As String) As Classes.clsJQLista

        Dim Resultado As Classes.clsJQLista = Nothing
        ' Enterprise Library matches these values to Lista_Jq's parameters by position, so their
        ' order must follow the procedure's parameter list.
        Using ds As DataSet = DALConn.defaultDB.ExecuteDataSet("Lista_Jq", Tabela, Chave, Pagina, Tamanho, Campo_Ordenacao, Ordem, Pesquisa_Campo, Pesquisa_Texto, Pesquisa_Condicao)

            ' With no rows, Resultado stays Nothing.
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                Resultado = New Classes.clsJQLista
                Resultado.page = Pagina
                Resultado.records = CInt(ds.Tables(0).Rows(0).Item(0))
                ' The page count rounds up: 45 records with Tamanho 10 gives 4.5, so total is 5.
                Resultado.total = Math.Ceiling(Resultado.records / Tamanho)
                ' Removing index 0 twice drops the first two columns, after the count has already
                ' been read from item 0.
                ds.Tables(0).Columns.RemoveAt(0)
                ds.Tables(0).Columns.RemoveAt(0)
                Resultado.rows = ds.Tables(0).Rows
            End If
        End Using
        Return Resultado
    End Function

End Class
