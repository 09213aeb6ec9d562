' Reads and writes address records (clsEnderecos) through stored procedures, using two data paths:
' the inherited defaultDB helper for most commands and direct SqlClient connections built from
' StringCnn for the rest. Writes turn each empty or missing text field into DBNull, and reads turn
' DBNull back into Nothing, so an empty string is never stored and never comes back. Address IDs
' travel as strings in the class and are parsed with New Guid at each command, so a malformed ID
' throws before any command runs. Inserir_Lista combines Eliminar_Todos and Inserir inside one
' transaction to replace a user's whole address set, while every other method runs as its own
' single command.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports Classes

''' <summary>
''' Shares one lazily created instance through GetInstance; the constructor is still public, so
''' callers can also create separate instances.
''' </summary>
Public Class dalEnderecos
    Inherits dalBase

#Region "Singleton"
    ' singleton pattern here!
    Private Shared MinhaInstancia As dalEnderecos

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' The first call creates the instance, and every later call returns that same object.
    ''' </summary>
    Public Shared Function GetInstance() As dalEnderecos
        If (MinhaInstancia Is Nothing) Then
            MinhaInstancia = New dalEnderecos()
        End If
        Return (MinhaInstancia)
    End Function

#End Region

    ''' <summary>
    ''' Replaces every stored address for Username with the given list as one atomic unit on a
    ''' single connection.
    ''' </summary>
    Public Sub Inserir_Lista(ByRef lista As List(Of clsEnderecos), Username As String)
        Using db As DbConnection = defaultDB.CreateConnection
            db.Open()
            Using trans As DbTransaction = db.BeginTransaction()

                ' Deleting first makes the list a full replacement, so an empty list commits with
                ' no addresses left for that user.
                Eliminar_Todos(Username, trans)

                For Each Endereco In lista
                    ' Each insert receives the transaction so it runs on this connection. If any
                    ' insert throws, Commit is skipped, and disposing the uncommitted transaction
                    ' rolls back the delete as well.
                    Inserir(Endereco, trans)
                Next
                ' Commit is reached only after every insert has succeeded.
                trans.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Inserts one address, either on its own or inside a caller's transaction when trans is given.
    ''' </summary>
    Public Sub Inserir(umEndereco As clsEnderecos, Optional ByVal trans As System.Data.Common.DbTransaction = Nothing)
        ' create a command object
        Using command As DbCommand = defaultDB.GetStoredProcCommand("Inserir_Endereco")
            '' define the parameters at the DB
            If Not String.IsNullOrEmpty(umEndereco.ID_Endereco) Then
                ' A non-empty ID switches to the second procedure, which also takes the ID.
                ' Without an ID, only the field parameters are sent to Inserir_Endereco. New Guid
                ' throws a FormatException for text that is not a GUID.
                command.CommandText = "Inserir_Endereco_2"
                defaultDB.AddInParameter(command, "ID_Endereco", DbType.Guid, New Guid(umEndereco.ID_Endereco))
            End If

            ' Each field maps both Nothing and "" to DBNull, so the database stores NULL either
            ' way. For example, Telefone = "" is saved as NULL and comes back from Lista as
            ' Nothing.
            defaultDB.AddInParameter(command, "Cliente", DbType.String, If(String.IsNullOrEmpty(umEndereco.Cliente), DBNull.Value, umEndereco.Cliente))
            defaultDB.AddInParameter(command, "Codigo", DbType.String, If(String.IsNullOrEmpty(umEndereco.Codigo), DBNull.Value, umEndereco.Codigo))
            defaultDB.AddInParameter(command, "Nome", DbType.String, If(String.IsNullOrEmpty(umEndereco.Nome), DBNull.Value, umEndereco.Nome))
            defaultDB.AddInParameter(command, "Contacto", DbType.String, If(String.IsNullOrEmpty(umEndereco.Contacto), DBNull.Value, umEndereco.Contacto))
            defaultDB.AddInParameter(command, "Telefone", DbType.String, If(String.IsNullOrEmpty(umEndereco.Telefone), DBNull.Value, umEndereco.Telefone))
            defaultDB.AddInParameter(command, "Morada1", DbType.String, If(String.IsNullOrEmpty(umEndereco.Morada1), DBNull.Value, umEndereco.Morada1))
            defaultDB.AddInParameter(command, "Morada2", DbType.String, If(String.IsNullOrEmpty(umEndereco.Morada2), DBNull.Value, umEndereco.Morada2))
            defaultDB.AddInParameter(command, "CodigoPostal", DbType.String, If(String.IsNullOrEmpty(umEndereco.CodigoPostal), DBNull.Value, umEndereco.CodigoPostal))
            defaultDB.AddInParameter(command, "Cidade", DbType.String, If(String.IsNullOrEmpty(umEndereco.Cidade), DBNull.Value, umEndereco.Cidade))
            defaultDB.AddInParameter(command, "Pais", DbType.String, If(String.IsNullOrEmpty(umEndereco.Pais), DBNull.Value, umEndereco.Pais))
            defaultDB.AddInParameter(command, "Email", DbType.String, If(String.IsNullOrEmpty(umEndereco.Email), DBNull.Value, umEndereco.Email))
            defaultDB.AddInParameter(command, "USA_Estado", DbType.String, If(String.IsNullOrEmpty(umEndereco.USA_Estado), DBNull.Value, umEndereco.USA_Estado))

            ' The overload that takes trans makes the command part of that transaction, which
            ' Inserir_Lista relies on for its all-or-nothing replace.
            If trans Is Nothing Then
                defaultDB.ExecuteNonQuery(command)
            Else
                defaultDB.ExecuteNonQuery(command, trans)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Deletes by ID alone. Unlike the overload below, it does not inspect the affected row count,
    ''' so an ID with no matching row returns without error.
    ''' </summary>
    Public Sub Eliminar(ID_Endereco As String)
        Using command As DbCommand = defaultDB.GetStoredProcCommand("Eliminar_Endereco")
            defaultDB.AddInParameter(command, "ID_Endereco", DbType.Guid, New Guid(ID_Endereco))
            defaultDB.ExecuteNonQuery(command)
        End Using
    End Sub

    ''' <summary>
    ''' Deletes only when the address matches both ID and Cliente, and reports a miss as an
    ''' exception.
    ''' </summary>
    Public Sub Eliminar(ID_Endereco As String, Cliente As String)
        Using cnn As New SqlConnection(StringCnn)
            cnn.Open()
            Using cmd As New SqlCommand("EliminarClienteEndereco", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("ID_Endereco", New Guid(ID_Endereco))
                cmd.Parameters.AddWithValue("Cliente", Cliente)

                ' ExecuteNonQuery returns the affected row count. A result of 0, or -1 when the
                ' procedure reports no counts, raises the exception, so a wrong owner and an
                ' unknown ID look the same to the caller.
                If cmd.ExecuteNonQuery() <= 0 Then
                    Throw New Exception("O endereço não foi encontrado!")
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Removes every address linked to Username. Inserir_Lista passes its transaction so that this
    ''' delete and the following inserts commit or roll back together.
    ''' </summary>
    Public Sub Eliminar_Todos(Username As String, Optional trans As System.Data.Common.DbTransaction = Nothing)
        Using command As DbCommand = defaultDB.GetStoredProcCommand("Eliminar_Endereco_Utilizador")
            defaultDB.AddInParameter(command, "Username", DbType.String, Username)
            If trans Is Nothing Then
                defaultDB.ExecuteNonQuery(command)
            Else
                defaultDB.ExecuteNonQuery(command, trans)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Updates an existing address identified by ID_Endereco, which must hold a valid GUID string;
    ''' Nothing or malformed text throws before the command runs. Cliente is not sent, so an update
    ''' cannot move an address to another client.
    ''' </summary>
    Public Sub Alterar(umEndereco As clsEnderecos)

        ' create a command object
        Using command As DbCommand = defaultDB.GetStoredProcCommand("Alterar_Endereco")

            '' define the parameters at the DB
            defaultDB.AddInParameter(command, "ID_Endereco", DbType.Guid, New Guid(umEndereco.ID_Endereco))
            ' As in Inserir, an empty field is written as NULL, so clearing a field overwrites the
            ' stored value with NULL rather than keeping it.
            defaultDB.AddInParameter(command, "Codigo", DbType.String, If(String.IsNullOrEmpty(umEndereco.Codigo), DBNull.Value, umEndereco.Codigo))
            defaultDB.AddInParameter(command, "Nome", DbType.String, If(String.IsNullOrEmpty(umEndereco.Nome), DBNull.Value, umEndereco.Nome))
            defaultDB.AddInParameter(command, "Contacto", DbType.String, If(String.IsNullOrEmpty(umEndereco.Contacto), DBNull.Value, umEndereco.Contacto))
            defaultDB.AddInParameter(command, "Telefone", DbType.String, If(String.IsNullOrEmpty(umEndereco.Telefone), DBNull.Value, umEndereco.Telefone))
            defaultDB.AddInParameter(command, "Morada1", DbType.String, If(String.IsNullOrEmpty(umEndereco.Morada1), DBNull.Value, umEndereco.Morada1))
            defaultDB.AddInParameter(command, "Morada2", DbType.String, If(String.IsNullOrEmpty(umEndereco.Morada2), DBNull.Value, umEndereco.Morada2))
            defaultDB.AddInParameter(command, "CodigoPostal", DbType.String, If(String.IsNullOrEmpty(umEndereco.CodigoPostal), DBNull.Value, umEndereco.CodigoPostal))
            defaultDB.AddInParameter(command, "Cidade", DbType.String, If(String.IsNullOrEmpty(umEndereco.Cidade), DBNull.Value, umEndereco.Cidade))
            defaultDB.AddInParameter(command, "Pais", DbType.String, If(String.IsNullOrEmpty(umEndereco.Pais), DBNull.Value, umEndereco.Pais))
            defaultDB.AddInParameter(command, "Email", DbType.String, If(String.IsNullOrEmpty(umEndereco.Email), DBNull.Value, umEndereco.Email))
            defaultDB.AddInParameter(command, "USA_Estado", DbType.String, If(String.IsNullOrEmpty(umEndereco.USA_Estado), DBNull.Value, umEndereco.USA_Estado))

            ' No row-count check follows, so updating an ID that does not exist completes without
            ' error.
            defaultDB.ExecuteNonQuery(command)

        End Using
    End Sub

    ''' <summary>
    ''' Returns all addresses of Cliente and never returns Nothing; a client with no rows gets an
    ''' empty list.
    ''' </summary>
    Public Function Lista(Cliente As String) As List(Of clsEnderecos)

        Dim DadosTabela As New List(Of clsEnderecos)
        Using DadosBD As New DataTable()
            ' The connection closes as soon as Fill completes, and the row mapping below works on
            ' the disconnected table.
            Using Cnn As New SqlClient.SqlConnection(StringCnn)
                Cnn.Open()
                Using Da As New SqlClient.SqlDataAdapter("ver_Enderecos", Cnn)
                    Da.SelectCommand.CommandType = CommandType.StoredProcedure
                    Da.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                    Da.Fill(DadosBD)
                End Using
            End Using

            If DadosBD IsNot Nothing AndAlso DadosBD.Rows.Count > 0 Then
                For Each umRegisto As DataRow In DadosBD.Rows
                    Dim umEndereco As New clsEnderecos()
                    With umEndereco

                        ' IIf evaluates both arms, so ToString also runs on a DBNull cell, where
                        ' it yields an empty string that is then discarded. The stored string form
                        ' of the GUID is what Eliminar, Alterar and Ficha parse back with New
                        ' Guid.
                        .ID_Endereco = IIf(umRegisto("ID_Endereco") Is DBNull.Value, Nothing, umRegisto("ID_Endereco").ToString())
                        .Cliente = IIf(umRegisto("Cliente") Is DBNull.Value, Nothing, umRegisto("Cliente"))
                        .Codigo = IIf(umRegisto("Codigo") Is DBNull.Value, Nothing, umRegisto("Codigo"))
                        .Nome = IIf(umRegisto("Nome") Is DBNull.Value, Nothing, umRegisto("Nome"))
                        .Contacto = IIf(umRegisto("Contacto") Is DBNull.Value, Nothing, umRegisto("Contacto"))
                        .Telefone = IIf(umRegisto("Telefone") Is DBNull.Value, Nothing, umRegisto("Telefone"))
                        .Morada1 = IIf(umRegisto("Morada1") Is DBNull.Value, Nothing, umRegisto("Morada1"))
                        .Morada2 = IIf(umRegisto("Morada2") Is DBNull.Value, Nothing, umRegisto("Morada2"))
                        .CodigoPostal = IIf(umRegisto("CodigoPostal") Is DBNull.Value, Nothing, umRegisto("CodigoPostal"))
                        .Cidade = IIf(umRegisto("Cidade") Is DBNull.Value, Nothing, umRegisto("Cidade"))
                        .Pais = IIf(umRegisto("Pais") Is DBNull.Value, Nothing, umRegisto("Pais"))
                        .Email = IIf(umRegisto("Email") Is DBNull.Value, Nothing, umRegisto("Email"))
                        .USA_Estado = IIf(umRegisto("USA_Estado") Is DBNull.Value, Nothing, umRegisto("USA_Estado"))
                        ' PaisNome and EstadoNome are filled only here; the Ficha overloads leave
                        ' them unset. The result set of ver_Enderecos must include both columns,
                        ' or the DataRow indexer throws.
                        .PaisNome = IIf(umRegisto("PaisNome") Is DBNull.Value, Nothing, umRegisto("PaisNome"))
                        .EstadoNome = IIf(umRegisto("EstadoNome") Is DBNull.Value, Nothing, umRegisto("EstadoNome"))

                    End With
                    DadosTabela.Add(umEndereco)
                Next
            End If
        End Using

        Return DadosTabela

    End Function

    ''' <summary>
    ''' Loads one address by ID. It returns Nothing when no row comes back, and reads only the first
    ''' row if several are returned.
    ''' </summary>
    Public Function Ficha(ID_Endereco As String) As clsEnderecos
        Dim umEndereco As clsEnderecos = Nothing

        ' create a command object - uses stored procedure 'ver_Endereco'
        Using command As DbCommand = defaultDB.GetStoredProcCommand("ver_Endereco")

            '' define the parameters at the DB
            defaultDB.AddInParameter(command, "ID_Endereco", DbType.Guid, New Guid(ID_Endereco))

            ' gather the data by invoking the execute reader method of the databse
            Using reader As IDataReader = defaultDB.ExecuteReader(command)

                ' was data gathered?
                If (reader IsNot Nothing) AndAlso reader.Read Then

                    ' fill the class item, e.g., object "umEndereco".
                    umEndereco = New clsEnderecos

#Region " POPULATE STATEMENTS "

                    With umEndereco
                        ' Uses the same column mapping as Lista, without PaisNome and EstadoNome.
                        .ID_Endereco = IIf(reader("ID_Endereco") Is DBNull.Value, Nothing, reader("ID_Endereco").ToString())
                        .Cliente = IIf(reader("Cliente") Is DBNull.Value, Nothing, reader("Cliente"))
                        .Codigo = IIf(reader("Codigo") Is DBNull.Value, Nothing, reader("Codigo"))
                        .Nome = IIf(reader("Nome") Is DBNull.Value, Nothing, reader("Nome"))
                        .Contacto = IIf(reader("Contacto") Is DBNull.Value, Nothing, reader("Contacto"))
                        .Telefone = IIf(reader("Telefone") Is DBNull.Value, Nothing, reader("Telefone"))
                        .Morada1 = IIf(reader("Morada1") Is DBNull.Value, Nothing, reader("Morada1"))
                        .Morada2 = IIf(reader("Morada2") Is DBNull.Value, Nothing, reader("Morada2"))
                        .CodigoPostal = IIf(reader("CodigoPostal") Is DBNull.Value, Nothing, reader("CodigoPostal"))
                        .Cidade = IIf(reader("Cidade") Is DBNull.Value, Nothing, reader("Cidade"))
                        .Pais = IIf(reader("Pais") Is DBNull.Value, Nothing, reader("Pais"))
                        .Email = IIf(reader("Email") Is DBNull.Value, Nothing, reader("Email"))
                        .USA_Estado = IIf(reader("USA_Estado") Is DBNull.Value, Nothing, reader("USA_Estado"))
                    End With

#End Region

                End If

            End Using

        End Using

        Return umEndereco
    End Function

    ''' <summary>
    ''' Looks up an address by client and code instead of by ID. Nothing means no match, and if
    ''' several rows match, only the first is used.
    ''' </summary>
    Public Function Ficha(Cliente As String, Codigo As String) As clsEnderecos
        Dim umEndereco As clsEnderecos = Nothing

        ' create a command object - uses stored procedure 'ver_Endereco_Codigo'
        Using command As DbCommand = defaultDB.GetStoredProcCommand("ver_Endereco_Codigo")

            '' define the parameters at the DB
            defaultDB.AddInParameter(command, "Cliente", DbType.String, Cliente)
            defaultDB.AddInParameter(command, "Codigo", DbType.String, Codigo)

            ' gather the data by invoking the execute reader method of the databse
            Using reader As IDataReader = defaultDB.ExecuteReader(command)

                ' was data gathered?
                If (reader IsNot Nothing) AndAlso reader.Read Then

                    ' fill the class item, e.g., object "umEndereco".
                    umEndereco = New clsEnderecos

#Region " POPULATE STATEMENTS "

                    With umEndereco

                        .ID_Endereco = IIf(reader("ID_Endereco") Is DBNull.Value, Nothing, reader("ID_Endereco").ToString())
                        .Cliente = IIf(reader("Cliente") Is DBNull.Value, Nothing, reader("Cliente"))
                        .Codigo = IIf(reader("Codigo") Is DBNull.Value, Nothing, reader("Codigo"))
                        .Nome = IIf(reader("Nome") Is DBNull.Value, Nothing, reader("Nome"))
                        .Contacto = IIf(reader("Contacto") Is DBNull.Value, Nothing, reader("Contacto"))
                        .Telefone = IIf(reader("Telefone") Is DBNull.Value, Nothing, reader("Telefone"))
                        .Morada1 = IIf(reader("Morada1") Is DBNull.Value, Nothing, reader("Morada1"))
                        .Morada2 = IIf(reader("Morada2") Is DBNull.Value, Nothing, reader("Morada2"))
                        .CodigoPostal = IIf(reader("CodigoPostal") Is DBNull.Value, Nothing, reader("CodigoPostal"))
                        .Cidade = IIf(reader("Cidade") Is DBNull.Value, Nothing, reader("Cidade"))
                        .Pais = IIf(reader("Pais") Is DBNull.Value, Nothing, reader("Pais"))
                        .Email = IIf(reader("Email") Is DBNull.Value, Nothing, reader("Email"))
                        .USA_Estado = IIf(reader("USA_Estado") Is DBNull.Value, Nothing, reader("USA_Estado"))

                    End With

#End Region

                End If

            End Using

        End Using

        Return umEndereco
    End Function

    ''' <summary>
    ''' Builds an address from a row of any table and sets only the properties whose column exists,
    ''' so absent columns keep the defaults of a new clsEnderecos. A Nothing row gives Nothing.
    ''' </summary>
    Public Shared Function Load(ByVal Registo As DataRow, ByVal Prefixo As String) As clsEnderecos

        Dim Novo As clsEnderecos = Nothing
        If Registo IsNot Nothing Then
            Novo = New clsEnderecos()

            With Novo
                ' The short-circuit If runs only the chosen branch, unlike the IIf calls in the
                ' instance methods.
                If Registo.Table.Columns.Contains("ID_Endereco") Then .ID_Endereco = If(Registo("ID_Endereco") Is DBNull.Value, Nothing, Registo("ID_Endereco").ToString())
                ' The Cliente_Final column fills Codigo, not Cliente. Cliente is never set by this
                ' method.
                If Registo.Table.Columns.Contains("Cliente_Final") Then .Codigo = If(Registo("Cliente_Final") Is DBNull.Value, Nothing, Registo("Cliente_Final"))
                If Registo.Table.Columns.Contains("Nome") Then .Nome = If(Registo("Nome") Is DBNull.Value, Nothing, Registo("Nome"))
                If Registo.Table.Columns.Contains("Contacto") Then .Contacto = If(Registo("Contacto") Is DBNull.Value, Nothing, Registo("Contacto"))
                If Registo.Table.Columns.Contains("Telefone") Then .Telefone = If(Registo("Telefone") Is DBNull.Value, Nothing, Registo("Telefone"))
                If Registo.Table.Columns.Contains("Morada1") Then .Morada1 = If(Registo("Morada1") Is DBNull.Value, Nothing, Registo("Morada1"))
                If Registo.Table.Columns.Contains("Morada2") Then .Morada2 = If(Registo("Morada2") Is DBNull.Value, Nothing, Registo("Morada2"))
                If Registo.Table.Columns.Contains("CodigoPostal") Then .CodigoPostal = If(Registo("CodigoPostal") Is DBNull.Value, Nothing, Registo("CodigoPostal"))
                If Registo.Table.Columns.Contains("Cidade") Then .Cidade = If(Registo("Cidade") Is DBNull.Value, Nothing, Registo("Cidade"))
                If Registo.Table.Columns.Contains("Pais") Then .Pais = If(Registo("Pais") Is DBNull.Value, Nothing, Registo("Pais"))
                If Registo.Table.Columns.Contains("Email") Then .Email = If(Registo("Email") Is DBNull.Value, Nothing, Registo("Email"))
                If Registo.Table.Columns.Contains("USA_Estado") Then .USA_Estado = If(Registo("USA_Estado") Is DBNull.Value, Nothing, Registo("USA_Estado"))
            End With
        End If

        Return Novo
    End Function

    ''' <summary>
    ''' Fetches an address only when it belongs to Cliente. The general mapping is left to
    ''' DALConn.getFicha, and ID_Endereco is then set from the first row.
    ''' </summary>
    Public Function Ficha(Cliente As String, IDEndereco As Guid) As clsEnderecos

        Using DadosBD As New DataTable()
            Using Cnn As New SqlClient.SqlConnection(StringCnn)
                Cnn.Open()
                Using Da As New SqlClient.SqlDataAdapter("getEnderecoCliente", Cnn)
                    Da.SelectCommand.CommandType = CommandType.StoredProcedure
                    Da.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                    Da.SelectCommand.Parameters.AddWithValue("@ID_Endereco", IDEndereco)
                    Da.Fill(DadosBD)
                End Using
            End Using
            Dim Obj As clsEnderecos = DALConn.getFicha(Of clsEnderecos)(DadosBD, "")
            If Obj IsNot Nothing AndAlso DadosBD IsNot Nothing AndAlso DadosBD.Rows.Count > 0 Then
                ' Sets ID_Endereco explicitly to the GUID's string form, the same format Lista and
                ' the other Ficha overloads produce. A NULL ID becomes Nothing.
                Obj.ID_Endereco = IIf(DadosBD.Rows(0)("ID_Endereco") Is DBNull.Value, Nothing, DadosBD.Rows(0)("ID_Endereco").ToString())
            End If
            ' Returning inside the Using block still disposes DadosBD when the method exits.
            Return Obj
        End Using

    End Function

    Public Function VerEnderecoID(Codigo As String, Utilizador As String) As String

        Dim Resultado As Object = Nothing
        Using cnn As New SqlConnection(StringCnn)
            cnn.Open()
            Using cmd As New SqlCommand("Ver_Endereco_ID", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Codigo", Codigo)
                cmd.Parameters.AddWithValue("@Cliente", Utilizador)
                Resultado = cmd.ExecuteScalar
            End Using
        End Using

        ' ExecuteScalar gives Nothing when no row is returned, and that case becomes "". A NULL
        ' first column arrives as DBNull, whose ToString is also "", so callers cannot tell the
        ' two apart.
        If Resultado Is Nothing Then
            Return ""
        Else
            Return Resultado.ToString
        End If

    End Function

End Class
