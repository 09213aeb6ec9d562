''' <summary>
''' Stores and reads price entries keyed by service, zone, client, package and weight, each carrying
''' two decimal prices, Preco_E and Preco_R, through stored procedures on DALConn.defaultDB.
''' GetInstance hands out one cached object. Inserir and Alterar send a whole clsZonas_Precos, while
''' Eliminar and Ficha take the five key values as separate arguments. Text values that are Nothing
''' or empty go to the database as NULL, and NULL columns come back as Nothing. Commands and readers
''' are opened and disposed inside each call, so only the cached instance lives between calls.
''' </summary>
Public Class dalZonas_Precos
    Inherits dalBase

    ''' <summary>
    ''' Filled by GetInstance on first use and then reused.
    ''' </summary>
    Private Shared MinhaInstancia As dalZonas_Precos

    Public Sub New()

    End Sub

    ''' <summary>
    ''' The first call builds the object and every later call returns it; New stays public, so
    ''' direct construction bypasses this cache.
    ''' </summary>
    Public Shared Function GetInstance() As dalZonas_Precos
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New dalZonas_Precos()
        End If
        Return MinhaInstancia
    End Function

    Public Sub Inserir(umZona_Preco As Classes.clsZonas_Precos)
        Using cmd As Common.DbCommand = DALConn.defaultDB.GetStoredProcCommand("Inserir_Zona_Preco")
            ' Text fields map Nothing or "" to NULL, so a Pacote of "" reaches the procedure as
            ' NULL; parameter names must match the procedure's own.
            DALConn.defaultDB.AddInParameter(cmd, "Servico", DbType.String, If(String.IsNullOrEmpty(umZona_Preco.Servico), DBNull.Value, DirectCast(umZona_Preco.Servico, Object)))
            DALConn.defaultDB.AddInParameter(cmd, "Zona", DbType.String, If(String.IsNullOrEmpty(umZona_Preco.Zona), DBNull.Value, DirectCast(umZona_Preco.Zona, Object)))
            DALConn.defaultDB.AddInParameter(cmd, "Cliente", DbType.String, If(String.IsNullOrEmpty(umZona_Preco.Cliente), DBNull.Value, DirectCast(umZona_Preco.Cliente, Object)))
            DALConn.defaultDB.AddInParameter(cmd, "Pacote", DbType.String, If(String.IsNullOrEmpty(umZona_Preco.Pacote), DBNull.Value, DirectCast(umZona_Preco.Pacote, Object)))
            ' Decimals are passed as they are, with no NULL mapping, so a zero weight or price is
            ' sent as 0.
            DALConn.defaultDB.AddInParameter(cmd, "Peso", DbType.Decimal, umZona_Preco.Peso)
            DALConn.defaultDB.AddInParameter(cmd, "Preco_E", DbType.Decimal, umZona_Preco.Preco_E)
            DALConn.defaultDB.AddInParameter(cmd, "Preco_R", DbType.Decimal, umZona_Preco.Preco_R)
            DALConn.defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub

    ''' <summary>
    ''' Takes the five key values directly rather than an object; an empty or Nothing text argument
    ''' is sent as NULL, the same mapping Inserir applies.
    ''' </summary>
    Public Sub Eliminar(Servico As String, Zona As String, Cliente As String, Pacote As String, Peso As Decimal)
        Using cmd As Common.DbCommand = DALConn.defaultDB.GetStoredProcCommand("Eliminar_Zona_Preco")
            DALConn.defaultDB.AddInParameter(cmd, "Servico", DbType.String, If(String.IsNullOrEmpty(Servico), DBNull.Value, DirectCast(Servico, Object)))
            DALConn.defaultDB.AddInParameter(cmd, "Zona", DbType.String, If(String.IsNullOrEmpty(Zona), DBNull.Value, DirectCast(Zona, Object)))
            DALConn.defaultDB.AddInParameter(cmd, "Cliente", DbType.String, If(String.IsNullOrEmpty(Cliente), DBNull.Value, DirectCast(Cliente, Object)))
            DALConn.defaultDB.AddInParameter(cmd, "Pacote", DbType.String, If(String.IsNullOrEmpty(Pacote), DBNull.Value, DirectCast(Pacote, Object)))
            DALConn.defaultDB.AddInParameter(cmd, "Peso", DbType.Decimal, Peso)
            DALConn.defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub

    Public Sub Alterar(umZona_Preco As Classes.clsZonas_Precos)
        ' Sends every field, key and prices alike, with the same NULL mapping as Inserir; which
        ' row changes depends on how the procedure uses these values.
        Using cmd As Common.DbCommand = DALConn.defaultDB.GetStoredProcCommand("Alterar_Zona_Preco")
            DALConn.defaultDB.AddInParameter(cmd, "Servico", DbType.String, If(String.IsNullOrEmpty(umZona_Preco.Servico), DBNull.Value, DirectCast(umZona_Preco.Servico, Object)))
            DALConn.defaultDB.AddInParameter(cmd, "Zona", DbType.String, If(String.IsNullOrEmpty(umZona_Preco.Zona), DBNull.Value, DirectCast(umZona_Preco.Zona, Object)))
            DALConn.defaultDB.AddInParameter(cmd, "Cliente", DbType.String, If(String.IsNullOrEmpty(umZona_Preco.Cliente), DBNull.Value, DirectCast(umZona_Preco.Cliente, Object)))
            DALConn.defaultDB.AddInParameter(cmd, "Pacote", DbType.String, If(String.IsNullOrEmpty(umZona_Preco.Pacote), DBNull.Value, DirectCast(umZona_Preco.Pacote, Object)))
            DALConn.defaultDB.AddInParameter(cmd, "Peso", DbType.Decimal, umZona_Preco.Peso)
            DALConn.defaultDB.AddInParameter(cmd, "Preco_E", DbType.Decimal, umZona_Preco.Preco_E)
            DALConn.defaultDB.AddInParameter(cmd, "Preco_R", DbType.Decimal, umZona_Preco.Preco_R)
            DALConn.defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub

    Public Function Lista() As List(Of Classes.clsZonas_Precos)
        Dim lista_Zonas_Precos As New List(Of Classes.clsZonas_Precos)
        ' Runs the procedure with no parameters; a reader of Nothing or no rows yields an empty
        ' list rather than Nothing.
        Using reader As IDataReader = DALConn.defaultDB.ExecuteReader("ver_Zonas_Precos")
            If reader Is Nothing Then Return lista_Zonas_Precos
            Dim umZona_Preco As Classes.clsZonas_Precos
            While reader.Read()
                umZona_Preco = New Classes.clsZonas_Precos()
                umZona_Preco.Servico = If(reader("Servico") Is DBNull.Value, Nothing, reader("Servico"))
                umZona_Preco.Zona = If(reader("Zona") Is DBNull.Value, Nothing, reader("Zona"))
                umZona_Preco.Cliente = If(reader("Cliente") Is DBNull.Value, Nothing, reader("Cliente"))
                umZona_Preco.Pacote = If(reader("Pacote") Is DBNull.Value, Nothing, reader("Pacote"))
                ' If returns Object here, so the value is converted on assignment; if the property
                ' is a value type, a NULL column becomes its default, for example 0 for a Decimal.
                umZona_Preco.Peso = If(reader("Peso") Is DBNull.Value, Nothing, reader("Peso"))
                umZona_Preco.Preco_E = If(reader("Preco_E") Is DBNull.Value, Nothing, reader("Preco_E"))
                umZona_Preco.Preco_R = If(reader("Preco_R") Is DBNull.Value, Nothing, reader("Preco_R"))
                lista_Zonas_Precos.Add(umZona_Preco)
            End While
        End Using
        Return lista_Zonas_Precos
    End Function

    ''' <summary>
    ''' Looks up one entry by its five key values and returns a filled object, or Nothing when no
    ''' row comes back.
    ''' </summary>
    Public Function Ficha(Servico As String, Zona As String, Cliente As String, Pacote As String, Peso As Decimal) As Classes.clsZonas_Precos
        Dim umZona_Preco As Classes.clsZonas_Precos = Nothing
        ' Uses the same procedure as Lista, but with the five key parameters added.
        Using cmd As Common.DbCommand = DALConn.defaultDB.GetStoredProcCommand("ver_Zonas_Precos")
            DALConn.defaultDB.AddInParameter(cmd, "Servico", DbType.String, If(String.IsNullOrEmpty(Servico), DBNull.Value, DirectCast(Servico, Object)))
            DALConn.defaultDB.AddInParameter(cmd, "Zona", DbType.String, If(String.IsNullOrEmpty(Zona), DBNull.Value, DirectCast(Zona, Object)))
            DALConn.defaultDB.AddInParameter(cmd, "Cliente", DbType.String, If(String.IsNullOrEmpty(Cliente), DBNull.Value, DirectCast(Cliente, Object)))
            DALConn.defaultDB.AddInParameter(cmd, "Pacote", DbType.String, If(String.IsNullOrEmpty(Pacote), DBNull.Value, DirectCast(Pacote, Object)))
            DALConn.defaultDB.AddInParameter(cmd, "Peso", DbType.Decimal, Peso)
            Using reader As IDataReader = DALConn.defaultDB.ExecuteReader(cmd)
                If reader Is Nothing Then Return umZona_Preco
                ' Only the first returned row is mapped; any further rows are ignored.
                If reader.Read() Then
                    umZona_Preco = New Classes.clsZonas_Precos()
                    umZona_Preco.Servico = If(reader("Servico") Is DBNull.Value, Nothing, reader("Servico"))
                    umZona_Preco.Zona = If(reader("Zona") Is DBNull.Value, Nothing, reader("Zona"))
                    umZona_Preco.Cliente = If(reader("Cliente") Is DBNull.Value, Nothing, reader("Cliente"))
                    umZona_Preco.Pacote = If(reader("Pacote") Is DBNull.Value, Nothing, reader("Pacote"))
                    umZona_Preco.Peso = If(reader("Peso") Is DBNull.Value, Nothing, reader("Peso"))
                    umZona_Preco.Preco_E = If(reader("Preco_E") Is DBNull.Value, Nothing, reader("Preco_E"))
                    umZona_Preco.Preco_R = If(reader("Preco_R") Is DBNull.Value, Nothing, reader("Preco_R"))
                End If
            End Using
        End Using
        Return umZona_Preco
    End Function

End Class
