Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data

Imports Classes
Imports System.Data.SqlClient

''' <summary>
''' Holds no per-call state of its own, so the instance from GetInstance and any instance made with
''' New behave the same.
''' </summary>
Public Class dalRegisto_Clientes
    Inherits dalBase

#Region "Singleton Pattern (apenas uma instancia de objetos desta classe)"

    ' guarda uma referência para o objeto instanciado da classe da DAL (singleton)
    Private Shared MinhaInstancia As dalRegisto_Clientes

    ' construtor sem parâmetros
    Public Sub New()

    End Sub

    ' devolve uma instância única desta classe
    Public Shared Function GetInstance() As dalRegisto_Clientes

        ' The first call creates the instance and stores it in MinhaInstancia, and every later
        ' call returns that same object.
        If (MinhaInstancia Is Nothing) Then
            MinhaInstancia = New dalRegisto_Clientes
        End If

        Return (MinhaInstancia)

    End Function

#End Region

    ''' <summary>
    ''' Inserir and Alterar send the same eleven parameters with the same rules, so a change to one
    ''' parameter list usually needs the same change in the other. ID must be empty, Nothing or
    ''' valid GUID text, because New Guid throws FormatException on anything else before the
    ''' procedure runs.
    ''' </summary>
    Public Sub Inserir(ByVal umRegisto_Cliente As clsRegisto_Clientes)

        ' define qual a stored procedure que vai invocar
        Using cmdGenerico As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Inserir_Registo_Cliente")

            ' define os parâmetros que a stored procedure espera
            DALConn.defaultDB.AddInParameter(cmdGenerico, "ID", DbType.Guid, If(String.IsNullOrEmpty(umRegisto_Cliente.ID), DBNull.Value, New Guid(umRegisto_Cliente.ID)))

            ' String.IsNullOrEmpty treats "" and Nothing alike, so a blank Nome reaches the
            ' procedure as DBNull and not as an empty string. The same rule applies to each string
            ' parameter below.
            DALConn.defaultDB.AddInParameter(cmdGenerico, "Nome", DbType.String, If(String.IsNullOrEmpty(umRegisto_Cliente.Nome), DBNull.Value, umRegisto_Cliente.Nome))

            DALConn.defaultDB.AddInParameter(cmdGenerico, "Morada", DbType.String, If(String.IsNullOrEmpty(umRegisto_Cliente.Morada), DBNull.Value, umRegisto_Cliente.Morada))

            DALConn.defaultDB.AddInParameter(cmdGenerico, "CodigoPostal", DbType.String, If(String.IsNullOrEmpty(umRegisto_Cliente.CodigoPostal), DBNull.Value, umRegisto_Cliente.CodigoPostal))

            DALConn.defaultDB.AddInParameter(cmdGenerico, "Localidade", DbType.String, If(String.IsNullOrEmpty(umRegisto_Cliente.Localidade), DBNull.Value, umRegisto_Cliente.Localidade))

            DALConn.defaultDB.AddInParameter(cmdGenerico, "Pais", DbType.String, If(String.IsNullOrEmpty(umRegisto_Cliente.Pais), DBNull.Value, umRegisto_Cliente.Pais))

            DALConn.defaultDB.AddInParameter(cmdGenerico, "Telefone", DbType.String, If(String.IsNullOrEmpty(umRegisto_Cliente.Telefone), DBNull.Value, umRegisto_Cliente.Telefone))

            DALConn.defaultDB.AddInParameter(cmdGenerico, "email", DbType.String, If(String.IsNullOrEmpty(umRegisto_Cliente.email), DBNull.Value, umRegisto_Cliente.email))

            DALConn.defaultDB.AddInParameter(cmdGenerico, "Contacto", DbType.String, If(String.IsNullOrEmpty(umRegisto_Cliente.Contacto), DBNull.Value, umRegisto_Cliente.Contacto))

            ' Data is passed as it stands with no DBNull substitution, so an unset Date goes to
            ' the database as Date.MinValue.
            DALConn.defaultDB.AddInParameter(cmdGenerico, "Data", DbType.Date, umRegisto_Cliente.Data)

            DALConn.defaultDB.AddInParameter(cmdGenerico, "NIF", DbType.String, If(String.IsNullOrEmpty(umRegisto_Cliente.NIF), DBNull.Value, umRegisto_Cliente.NIF))

            ' executa a operação à bade a dados
            DALConn.defaultDB.ExecuteNonQuery(cmdGenerico)

        End Using

    End Sub

    ''' <summary>
    ''' ID must be valid GUID text. Nothing makes New Guid throw ArgumentNullException, and
    ''' malformed text makes it throw FormatException, in both cases before the procedure runs.
    ''' </summary>
    Public Sub Eliminar(ByVal ID As String)

        ' define qual a stored procedure que vai invocar
        Using cmdGenerico As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Eliminar_Registo_Cliente")

            ' define os parâmetros que a stored procedure espera
            DALConn.defaultDB.AddInParameter(cmdGenerico, "ID", DbType.Guid, New Guid(ID))

            ' executa a operação à bade a dados
            DALConn.defaultDB.ExecuteNonQuery(cmdGenerico)

        End Using

    End Sub

    ''' <summary>
    ''' The ID parameter is built the same way as in Inserir, so an empty ID is sent as DBNull and
    ''' not as a GUID.
    ''' </summary>
    Public Sub Alterar(ByVal umRegisto_Cliente As clsRegisto_Clientes)

        ' define qual a stored procedure que vai invocar
        Using cmdGenerico As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Alterar_Registo_Cliente")

            ' define os parâmetros que a stored procedure espera
            DALConn.defaultDB.AddInParameter(cmdGenerico, "ID", DbType.Guid, If(String.IsNullOrEmpty(umRegisto_Cliente.ID), DBNull.Value, New Guid(umRegisto_Cliente.ID)))

            DALConn.defaultDB.AddInParameter(cmdGenerico, "Nome", DbType.String, If(String.IsNullOrEmpty(umRegisto_Cliente.Nome), DBNull.Value, umRegisto_Cliente.Nome))

            DALConn.defaultDB.AddInParameter(cmdGenerico, "Morada", DbType.String, If(String.IsNullOrEmpty(umRegisto_Cliente.Morada), DBNull.Value, umRegisto_Cliente.Morada))

            DALConn.defaultDB.AddInParameter(cmdGenerico, "CodigoPostal", DbType.String, If(String.IsNullOrEmpty(umRegisto_Cliente.CodigoPostal), DBNull.Value, umRegisto_Cliente.CodigoPostal))

            DALConn.defaultDB.AddInParameter(cmdGenerico, "Localidade", DbType.String, If(String.IsNullOrEmpty(umRegisto_Cliente.Localidade), DBNull.Value, umRegisto_Cliente.Localidade))

            DALConn.defaultDB.AddInParameter(cmdGenerico, "Pais", DbType.String, If(String.IsNullOrEmpty(umRegisto_Cliente.Pais), DBNull.Value, umRegisto_Cliente.Pais))

            DALConn.defaultDB.AddInParameter(cmdGenerico, "Telefone", DbType.String, If(String.IsNullOrEmpty(umRegisto_Cliente.Telefone), DBNull.Value, umRegisto_Cliente.Telefone))

            DALConn.defaultDB.AddInParameter(cmdGenerico, "email", DbType.String, If(String.IsNullOrEmpty(umRegisto_Cliente.email), DBNull.Value, umRegisto_Cliente.email))

            DALConn.defaultDB.AddInParameter(cmdGenerico, "Contacto", DbType.String, If(String.IsNullOrEmpty(umRegisto_Cliente.Contacto), DBNull.Value, umRegisto_Cliente.Contacto))

            DALConn.defaultDB.AddInParameter(cmdGenerico, "Data", DbType.Date, umRegisto_Cliente.Data)

            DALConn.defaultDB.AddInParameter(cmdGenerico, "NIF", DbType.String, If(String.IsNullOrEmpty(umRegisto_Cliente.NIF), DBNull.Value, umRegisto_Cliente.NIF))

            ' executa a operação à bade a dados
            DALConn.defaultDB.ExecuteNonQuery(cmdGenerico)

        End Using

    End Sub

    ''' <summary>
    ''' Calls the procedure by name with no parameters and returns a list that is never Nothing; it
    ''' is empty when the procedure returns no rows.
    ''' </summary>
    Function Lista() As List(Of clsRegisto_Clientes)

        Dim umRegisto_Cliente As clsRegisto_Clientes
        Dim lstRegisto_Clientes As List(Of clsRegisto_Clientes)

        ' define a lista que vai conter a coleção de objetos
        lstRegisto_Clientes = New List(Of clsRegisto_Clientes)

        ' define qual a stored procedure que vai invocar
        Using dr As IDataReader = DALConn.defaultDB.ExecuteReader("ver_Registo_Clientes")
            ' Each row becomes one clsRegisto_Clientes. The GUID in the ID column comes back as
            ' its ToString text, and DBNull string columns become Nothing. A DBNull Data becomes
            ' Date.MinValue, because Nothing converted to Date is the default Date, and a DBNull
            ' Particular becomes False in the same way.
            If (Not dr Is Nothing) Then

                ' percorre todas as linhas do dataset
                While (dr.Read())

                    ' cria uma nova instância da classe Registo_Cliente e inicializa com os valores do registo
                    umRegisto_Cliente = New clsRegisto_Clientes With {
                        .ID = CType(IIf(dr("ID") Is DBNull.Value, Nothing, dr("ID").ToString()), String),
                        .Nome = CType(IIf(dr("Nome") Is DBNull.Value, Nothing, dr("Nome")), String),
                        .Morada = CType(IIf(dr("Morada") Is DBNull.Value, Nothing, dr("Morada")), String),
                        .CodigoPostal = CType(IIf(dr("CodigoPostal") Is DBNull.Value, Nothing, dr("CodigoPostal")), String),
                        .Localidade = CType(IIf(dr("Localidade") Is DBNull.Value, Nothing, dr("Localidade")), String),
                        .Pais = CType(IIf(dr("Pais") Is DBNull.Value, Nothing, dr("Pais")), String),
                        .Telefone = CType(IIf(dr("Telefone") Is DBNull.Value, Nothing, dr("Telefone")), String),
                        .email = CType(IIf(dr("email") Is DBNull.Value, Nothing, dr("email")), String),
                        .Contacto = CType(IIf(dr("Contacto") Is DBNull.Value, Nothing, dr("Contacto")), String),
                        .Data = CType(IIf(dr("Data") Is DBNull.Value, Nothing, dr("Data")), Date),
                        .NIF = CType(IIf(dr("NIF") Is DBNull.Value, Nothing, dr("NIF")), String),
                        .Particular = CType(IIf(dr("Particular") Is DBNull.Value, Nothing, dr("Particular")), Boolean)
                    }

                    ' adiciona o objeto criado à lista
                    lstRegisto_Clientes.Add(umRegisto_Cliente)
                End While

            End If

        End Using

        ' devolve a coleção de objetos obtidas
        Return (lstRegisto_Clientes)

    End Function

    ''' <summary>
    ''' Reads only the first row the procedure returns, using the same column mapping as Lista. ID
    ''' must be valid GUID text, or New Guid throws before the query runs.
    ''' </summary>
    Function Ficha(ByVal ID As String) As clsRegisto_Clientes

        ' Starting at Nothing makes the method return Nothing when no row is found, so callers
        ' must check for Nothing before using the result.
        Dim umRegisto_Cliente As clsRegisto_Clientes = Nothing

        ' define qual a stored procedure que vai invocar
        Using oCmdGenerico As DbCommand = DALConn.defaultDB.GetStoredProcCommand("ver_Registo_Cliente")

            ' define os parâmetros que a stored procedure espera
            DALConn.defaultDB.AddInParameter(oCmdGenerico, "ID", DbType.Guid, New Guid(ID))

            ' executa a operação à bade a dados
            Using dr As IDataReader = DALConn.defaultDB.ExecuteReader(oCmdGenerico)

                ' verifica se a consulta retornou alguma coisa
                If (Not dr Is Nothing) Then

                    ' verifica se conseguiu ler um registo
                    If (dr.Read()) Then

                        ' cria uma nova instância da classe Registo_Cliente e inicializa com os valores do registo
                        umRegisto_Cliente = New clsRegisto_Clientes With {
                            .ID = CType(IIf(dr("ID") Is DBNull.Value, Nothing, dr("ID").ToString()), String),
                            .Nome = CType(IIf(dr("Nome") Is DBNull.Value, Nothing, dr("Nome")), String),
                            .Morada = CType(IIf(dr("Morada") Is DBNull.Value, Nothing, dr("Morada")), String),
                            .CodigoPostal = CType(IIf(dr("CodigoPostal") Is DBNull.Value, Nothing, dr("CodigoPostal")), String),
                            .Localidade = CType(IIf(dr("Localidade") Is DBNull.Value, Nothing, dr("Localidade")), String),
                            .Pais = CType(IIf(dr("Pais") Is DBNull.Value, Nothing, dr("Pais")), String),
                            .Telefone = CType(IIf(dr("Telefone") Is DBNull.Value, Nothing, dr("Telefone")), String),
                            .email = CType(IIf(dr("email") Is DBNull.Value, Nothing, dr("email")), String),
                            .Contacto = CType(IIf(dr("Contacto") Is DBNull.Value, Nothing, dr("Contacto")), String),
                            .Data = CType(IIf(dr("Data") Is DBNull.Value, Nothing, dr("Data")), Date),
                            .NIF = CType(IIf(dr("NIF") Is DBNull.Value, Nothing, dr("NIF")), String),
                            .Particular = CType(IIf(dr("Particular") Is DBNull.Value, False, dr("Particular")), Boolean)
                        }

                    End If

                End If

            End Using

        End Using

        ' devolve o objeto preenchido com as informações do registo
        Return (umRegisto_Cliente)

    End Function

    ''' <summary>
    ''' Runs the whole ver_Registo_Clientes query into a DataTable and only checks whether any row
    ''' came back.
    ''' </summary>
    Public Function Existe_Registos() As Boolean
        Using dt As New DataTable

            ' Builds a SqlConnection directly from DALConn.StringCnn instead of using defaultDB,
            ' and the Using block closes it when the method returns.
            Using cnn As New SqlConnection(DALConn.StringCnn)
                ' Opening the connection here keeps it open through Fill. SqlDataAdapter would
                ' otherwise open the connection and close it again on its own.
                cnn.Open()

                Using da As New SqlDataAdapter("ver_Registo_Clientes", cnn)
                    ' Without StoredProcedure the adapter would send the name as plain SQL text.
                    da.SelectCommand.CommandType = CommandType.StoredProcedure

                    da.Fill(dt)

                    ' Returns True when the procedure gives back one or more rows, and False when
                    ' it gives back none.
                    Return (Not dt Is Nothing AndAlso dt.Rows.Count > 0)

                End Using

            End Using

        End Using
    End Function

End Class
