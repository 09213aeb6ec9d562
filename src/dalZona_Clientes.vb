''' <summary>
''' Moves zone–client pairs between clsZona_Clientes objects and the database through stored
''' procedures on the shared DALConn.defaultDB connection. Callers get one shared object from
''' GetInstance. The write methods turn a missing or empty Zona or Cliente into database NULL, and
''' the read methods turn NULL columns back into Nothing. Each method builds, runs and disposes its
''' own command or reader, so only the cached instance is kept between calls.
''' </summary>
Public Class dalZona_Clientes
    Inherits dalBase

    ''' <summary>
    ''' Cached object handed out by GetInstance; it stays Nothing until the first call.
    ''' </summary>
    Private Shared MinhaInstancia As dalZona_Clientes

    Public Sub New()

    End Sub

    ''' <summary>
    ''' The first call creates the object and later calls return that same object; the public
    ''' constructor still allows separate objects outside this cache.
    ''' </summary>
    Public Shared Function GetInstance() As dalZona_Clientes
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New dalZona_Clientes()
        End If
        Return MinhaInstancia
    End Function

    Public Sub Inserir(umZona_Cliente As Classes.clsZona_Clientes)
        Using cmd As Common.DbCommand = DALConn.defaultDB.GetStoredProcCommand("Inserir_Zona_Cliente")
            ' Nothing and "" are both sent as NULL, so a Zona of "" is stored as NULL; the
            ' DirectCast to Object lets both branches of If share one type.
            DALConn.defaultDB.AddInParameter(cmd, "Zona", DbType.String, If(String.IsNullOrEmpty(umZona_Cliente.Zona), DBNull.Value, DirectCast(umZona_Cliente.Zona, Object)))
            DALConn.defaultDB.AddInParameter(cmd, "Cliente", DbType.String, If(String.IsNullOrEmpty(umZona_Cliente.Cliente), DBNull.Value, DirectCast(umZona_Cliente.Cliente, Object)))
            DALConn.defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub

    Public Sub Eliminar()
        Using cmd As Common.DbCommand = DALConn.defaultDB.GetStoredProcCommand("Eliminar_Zona_Cliente")
            ' No parameters are added, so which rows are removed is decided entirely inside the
            ' procedure.
            DALConn.defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub

    Public Sub Alterar(umZona_Cliente As Classes.clsZona_Clientes)
        Using cmd As Common.DbCommand = DALConn.defaultDB.GetStoredProcCommand("Alterar_Zona_Cliente")
            DALConn.defaultDB.AddInParameter(cmd, "Zona", DbType.String, If(String.IsNullOrEmpty(umZona_Cliente.Zona), DBNull.Value, DirectCast(umZona_Cliente.Zona, Object)))
            DALConn.defaultDB.AddInParameter(cmd, "Cliente", DbType.String, If(String.IsNullOrEmpty(umZona_Cliente.Cliente), DBNull.Value, DirectCast(umZona_Cliente.Cliente, Object)))
            DALConn.defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub

    Public Function Lista() As List(Of Classes.clsZona_Clientes)
        Dim lista_Zona_Clientes As New List(Of Classes.clsZona_Clientes)
        ' Naming the procedure alone runs it without parameters; a reader of Nothing or zero rows
        ' both give back an empty list, never Nothing.
        Using reader As IDataReader = DALConn.defaultDB.ExecuteReader("ver_Zona_Clientes")
            If reader Is Nothing Then Return lista_Zona_Clientes
            Dim umZona_Cliente As Classes.clsZona_Clientes
            While reader.Read()
                umZona_Cliente = New Classes.clsZona_Clientes()
                ' A NULL column becomes Nothing, so a value stored as NULL from "" reads back as
                ' Nothing, not "".
                umZona_Cliente.Zona = If(reader("Zona") Is DBNull.Value, Nothing, reader("Zona"))
                umZona_Cliente.Cliente = If(reader("Cliente") Is DBNull.Value, Nothing, reader("Cliente"))
                lista_Zona_Clientes.Add(umZona_Cliente)
            End While
        End Using
        Return lista_Zona_Clientes
    End Function

    Public Function Ficha() As Classes.clsZona_Clientes
        Dim umZona_Cliente As Classes.clsZona_Clientes = Nothing
        Using cmd As Common.DbCommand = DALConn.defaultDB.GetStoredProcCommand("ver_Zona_Cliente")
            Using reader As IDataReader = DALConn.defaultDB.ExecuteReader(cmd)
                If reader Is Nothing Then Return umZona_Cliente
                ' Only the first row is read; when none comes back the method returns Nothing, so
                ' callers must check for it.
                If reader.Read() Then
                    umZona_Cliente = New Classes.clsZona_Clientes()
                    umZona_Cliente.Zona = If(reader("Zona") Is DBNull.Value, Nothing, reader("Zona"))
                    umZona_Cliente.Cliente = If(reader("Cliente") Is DBNull.Value, Nothing, reader("Cliente"))
                End If
            End Using
        End Using
        Return umZona_Cliente
    End Function

End Class
