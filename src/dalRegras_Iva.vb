Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data

Imports Classes

''' <summary>
''' Data access for VAT rules keyed by a one-character Codigo, with the same shared-instance pattern
''' as the customer class.
''' </summary>
Public Class dalRegras_Iva
    Inherits dalBase

#Region "Singleton Pattern (apenas uma instancia de objetos desta classe)"

    ' guarda uma referência para o objeto instanciado da classe da DAL (singleton)
    Private Shared MinhaInstancia As dalRegras_Iva

    ' construtor sem parâmetros
    Public Sub New()

    End Sub

    ' devolve uma instância única desta classe
    Public Shared Function GetInstance() As dalRegras_Iva

        ' The instance is created on the first call and reused afterwards.
        If (MinhaInstancia Is Nothing) Then
            MinhaInstancia = New dalRegras_Iva
        End If

        Return (MinhaInstancia)

    End Function

#End Region

    ''' <summary>
    ''' Codigo is sent as given with no NULL mapping; an empty or missing Descricao or IVA is sent
    ''' as NULL. IVA travels as text, not as a number.
    ''' </summary>
    Public Sub Inserir(ByVal umRegra_Iva As clsRegras_Iva)

        ' define qual a stored procedure que vai invocar
        Using cmdGenerico As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Inserir_Regra_Iva")

            ' define os parâmetros que a stored procedure espera
            DALConn.defaultDB.AddInParameter(cmdGenerico, "Codigo", DbType.String, umRegra_Iva.Codigo)

            DALConn.defaultDB.AddInParameter(cmdGenerico, "Descricao", DbType.String, If(String.IsNullOrEmpty(umRegra_Iva.Descricao), DBNull.Value, umRegra_Iva.Descricao))

            DALConn.defaultDB.AddInParameter(cmdGenerico, "IVA", DbType.String, If(String.IsNullOrEmpty(umRegra_Iva.IVA), DBNull.Value, umRegra_Iva.IVA))

            ' executa a operação à bade a dados
            DALConn.defaultDB.ExecuteNonQuery(cmdGenerico)

        End Using

    End Sub

    ''' <summary>
    ''' The Char is sent as a one-character string parameter.
    ''' </summary>
    Public Sub Eliminar(ByVal Codigo As Char)

        ' define qual a stored procedure que vai invocar
        Using cmdGenerico As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Eliminar_Regra_Iva")

            ' define os parâmetros que a stored procedure espera
            DALConn.defaultDB.AddInParameter(cmdGenerico, "Codigo", DbType.String, Codigo)

            ' executa a operação à bade a dados
            DALConn.defaultDB.ExecuteNonQuery(cmdGenerico)

        End Using

    End Sub

    ''' <summary>
    ''' Same parameters and NULL rules as Inserir, so a change to one parameter list belongs in the
    ''' other.
    ''' </summary>
    Public Sub Alterar(ByVal umRegra_Iva As clsRegras_Iva)

        ' define qual a stored procedure que vai invocar
        Using cmdGenerico As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Alterar_Regra_Iva")

            ' define os parâmetros que a stored procedure espera
            DALConn.defaultDB.AddInParameter(cmdGenerico, "Codigo", DbType.String, umRegra_Iva.Codigo)

            DALConn.defaultDB.AddInParameter(cmdGenerico, "Descricao", DbType.String, If(String.IsNullOrEmpty(umRegra_Iva.Descricao), DBNull.Value, umRegra_Iva.Descricao))

            DALConn.defaultDB.AddInParameter(cmdGenerico, "IVA", DbType.String, If(String.IsNullOrEmpty(umRegra_Iva.IVA), DBNull.Value, umRegra_Iva.IVA))

            ' executa a operação à bade a dados
            DALConn.defaultDB.ExecuteNonQuery(cmdGenerico)

        End Using

    End Sub

    ''' <summary>
    ''' Returns an empty list, never Nothing, when there are no rules. Converting Codigo to Char
    ''' keeps only its first character, and a NULL Codigo becomes Chr(0).
    ''' </summary>
    Function Lista() As List(Of clsRegras_Iva)

        Dim umRegra_Iva As clsRegras_Iva
        Dim lstRegras_Iva As List(Of clsRegras_Iva)

        ' define a lista que vai conter a coleção de objetos
        lstRegras_Iva = New List(Of clsRegras_Iva)

        ' define qual a stored procedure que vai invocar
        Using dr As IDataReader = DALConn.defaultDB.ExecuteReader("ver_Regras_Iva")
            ' Disposing the reader at End Using closes it even if converting a row throws.
            If (Not dr Is Nothing) Then

                ' percorre todas as linhas do dataset
                While (dr.Read())

                    ' cria uma nova instância da classe Regras_Iva e inicializa com os valores do registo
                    umRegra_Iva = New clsRegras_Iva With {
                        .Codigo = CType(IIf(dr("Codigo") Is DBNull.Value, Nothing, dr("Codigo")), Char),
                        .Descricao = CType(IIf(dr("Descricao") Is DBNull.Value, Nothing, dr("Descricao")), String),
                        .IVA = CType(IIf(dr("IVA") Is DBNull.Value, Nothing, dr("IVA")), String)
                    }

                    ' adiciona o objeto criado à lista
                    lstRegras_Iva.Add(umRegra_Iva)
                End While

            End If

        End Using

        ' devolve a coleção de objetos obtidas
        Return (lstRegras_Iva)

    End Function

    ''' <summary>
    ''' Returns Nothing when no rule matches Codigo; if several rows come back, only the first is
    ''' used.
    ''' </summary>
    Function Ficha(ByVal Codigo As Char) As clsRegras_Iva

        Dim umRegra_Iva As clsRegras_Iva = Nothing

        ' define qual a stored procedure que vai invocar
        Using oCmdGenerico As DbCommand = DALConn.defaultDB.GetStoredProcCommand("ver_Regra_Iva")

            ' define os parâmetros que a stored procedure espera
            DALConn.defaultDB.AddInParameter(oCmdGenerico, "Codigo", DbType.String, Codigo)

            ' executa a operação à bade a dados
            Using dr As IDataReader = DALConn.defaultDB.ExecuteReader(oCmdGenerico)

                ' verifica se a consulta retornou alguma coisa
                If (Not dr Is Nothing) Then

                    ' verifica se conseguiu ler um registo
                    If (dr.Read()) Then

                        ' cria uma nova instância da classe Regras_Iva e inicializa com os valores do registo
                        umRegra_Iva = New clsRegras_Iva With {
                            .Codigo = CType(IIf(dr("Codigo") Is DBNull.Value, Nothing, dr("Codigo")), Char),
                            .Descricao = CType(IIf(dr("Descricao") Is DBNull.Value, Nothing, dr("Descricao")), String),
                            .IVA = CType(IIf(dr("IVA") Is DBNull.Value, Nothing, dr("IVA")), String)
                        }

                    End If

                End If

            End Using

        End Using

        ' devolve o objeto preenchido com as informações do registo
        Return (umRegra_Iva)

    End Function

End Class
