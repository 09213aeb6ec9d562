' Reads records from the VistaDB table UserData1 and copies each row into a Classes.DataBaseFicha.
' Lista returns the full set from an in-memory cache, keeping only rows that have a name, and
' rebuilds that cache when it is empty or older than an hour. Ficha loads one record by ID
' straight from the table and then calls Links to attach the LinkItems entries of type LinkedFile
' for that record. Callers share one object through GetInstance, so they also share the cache and
' its timestamp.
Imports System.Data.SqlClient
Imports Transportes.Global.Common.TextFormat
Imports VistaDB.Provider
Public Class DataBaseFichas

    ''' <summary>
    ''' Connection string used by all three queries. Each query opens and closes its own connection
    ''' with it, and the open mode requests exclusive read-only access.
    ''' </summary>
    Property cnnStr As String = "Data Source=\\203.0.113.4\Empresa\DBOData\2dbmkSystem.vdb3;Password=YOUR_PASSWORD;Open Mode=ExclusiveReadOnly;"
    ''' <summary>
    ''' Result of Lista. It is Nothing until the first call and is replaced by a new list on each
    ''' reload, so a caller holding an earlier list keeps the old copy.
    ''' </summary>
    Private ListaCach As List(Of Classes.DataBaseFicha)
    ''' <summary>
    ''' Time of the last completed reload. It keeps its default until the first load, and the null
    ''' check in Lista forces that first load anyway.
    ''' </summary>
    Dim DataUpdate As DateTime
    Shared MinhaInstancia As DataBaseFichas

    ''' <summary>
    ''' Creates the instance on the first call and returns the same object afterwards, so ListaCach
    ''' and DataUpdate persist across callers.
    ''' </summary>
    Public Shared Function GetInstance() As DataBaseFichas
        If MinhaInstancia Is Nothing Then MinhaInstancia = New DataBaseFichas
        Return MinhaInstancia
    End Function


    Public Function Lista() As List(Of Classes.DataBaseFicha)
        ' Reloads when there is no cache, when the cache is empty, or when the last load is more
        ' than 60 minutes old. For example, after a load at 10:00, a call at 10:59 returns the
        ' cached list and a call at 11:01 queries again. Because Count = 0 also triggers a reload,
        ' a table with no named rows is re-queried on every call.
        If (ListaCach Is Nothing OrElse ListaCach.Count = 0) OrElse DataUpdate.AddMinutes(60) < Now Then

            ' The cache is emptied before the query runs. If the open or the fill throws, the next
            ' call sees an empty list and tries again.
            ListaCach = New List(Of Classes.DataBaseFicha)

            Using cnn As New VistaDBConnection(Me.cnnStr)
                cnn.Open()
                Using Cmd As New VistaDBCommand With {.Connection = cnn}
                    Using Da As New VistaDBDataAdapter
                        Dim Ds As New DataSet
                        Da.SelectCommand = Cmd
                        Cmd.CommandText = "select * from UserData1"
                        Da.Fill(Ds)
                        cnn.Close()
                        If Ds IsNot Nothing Then
                            ' Columns are read by position, not by name, so this mapping depends
                            ' on the column order of UserData1. Ordinals 9 and 17 are not copied.
                            ' Each value passes through DALConn.NullValue before it is assigned.
                            For Each r As DataRow In Ds.Tables(0).AsEnumerable
                                Dim novo As New Classes.DataBaseFicha
                                novo.ID = DALConn.NullValue(r(0))
                                novo.Nome = DALConn.NullValue(r(1))
                                novo.Morada2 = DALConn.NullValue(r(2))
                                novo.ECliente = DALConn.NullValue(r(3))
                                novo.Contacto = DALConn.NullValue(r(4))
                                novo.CodigoPostal = DALConn.NullValue(r(5))
                                novo.Telefone = DALConn.NullValue(r(6))
                                novo.EFornecedor = DALConn.NullValue(r(7))
                                novo.Notas = DALConn.NullValue(r(8))
                                novo.WEB = DALConn.NullValue(r(10))
                                novo.Morada1 = DALConn.NullValue(r(11))
                                novo.TelefoneContacto = DALConn.NullValue(r(12))
                                novo.Localidade = DALConn.NullValue(r(13))
                                novo.EmailContacto = DALConn.NullValue(r(14))
                                novo.Pais = DALConn.NullValue(r(15))
                                novo.Fax = DALConn.NullValue(r(16))
                                novo.Email = DALConn.NullValue(r(18))
                                novo.Mercado = DALConn.NullValue(r(19))
                                novo.Servicos = DALConn.NullValue(r(20))
                                novo.Tabelas = DALConn.NullValue(r(21))
                                novo.NIF = DALConn.NullValue(r(22))
                                novo.Numero = DALConn.NullValue(r(23))
                                novo.ZonaNota1 = DALConn.NullValue(r(24))
                                novo.ZonaNota2 = DALConn.NullValue(r(25))
                                novo.ZonaCentro = DALConn.NullValue(r(26))
                                novo.ZonaOutros = DALConn.NullValue(r(27))
                                ' Only these four text fields are trimmed, and only here. Ficha
                                ' returns the same fields untrimmed.
                                If Not String.IsNullOrEmpty(novo.Notas) Then novo.Notas = novo.Notas.Trim()
                                If Not String.IsNullOrEmpty(novo.Tabelas) Then novo.Tabelas = novo.Tabelas.Trim()
                                If Not String.IsNullOrEmpty(novo.Mercado) Then novo.Mercado = novo.Mercado.Trim()
                                If Not String.IsNullOrEmpty(novo.Servicos) Then novo.Servicos = novo.Servicos.Trim()

                                ' Rows whose Nome is empty are left out of the list, although
                                ' Ficha still loads them by ID.
                                If Not String.IsNullOrEmpty(novo.Nome) Then ListaCach.Add(novo)

                            Next

                            ' The timestamp is set only after every row has been copied, so the
                            ' 60-minute window starts at the end of a complete load.
                            Me.DataUpdate = Now
                        End If

                    End Using
                End Using
            End Using

        End If
        Return ListaCach

    End Function
    ''' <summary>
    ''' Queries UserData1 by ID without reading or updating the cache, so it sees changes made since
    ''' the last Lista reload. If no row matches, the object created at the start is returned with
    ''' its default values, and Links is still queried with whatever ID that object holds.
    ''' </summary>
    Public Function Ficha(ID As Integer) As Classes.DataBaseFicha
        Dim novo As New Classes.DataBaseFicha
        Using cnn As New VistaDBConnection(Me.cnnStr)
            cnn.Open()
            Using Cmd As New VistaDBCommand With {.Connection = cnn}
                Using Da As New VistaDBDataAdapter
                    Dim Ds As New DataSet
                    Da.SelectCommand = Cmd
                    Cmd.CommandText = "select * from UserData1 where ID = @ID"
                    ' The ID is bound as a parameter rather than placed in the SQL text.
                    Da.SelectCommand.Parameters.AddWithValue("@ID", ID)
                    Da.Fill(Ds)
                    cnn.Close()
                    If Ds IsNot Nothing Then
                        For Each r As DataRow In Ds.Tables(0).AsEnumerable
                            ' Uses the same positional column mapping as Lista, so a change to the
                            ' table layout has to be made in both places.
                            novo = New Classes.DataBaseFicha
                            novo.ID = DALConn.NullValue(r(0))
                            novo.Nome = DALConn.NullValue(r(1))
                            novo.Morada2 = DALConn.NullValue(r(2))
                            novo.ECliente = DALConn.NullValue(r(3))
                            novo.Contacto = DALConn.NullValue(r(4))
                            novo.CodigoPostal = DALConn.NullValue(r(5))
                            novo.Telefone = DALConn.NullValue(r(6))
                            novo.EFornecedor = DALConn.NullValue(r(7))
                            novo.Notas = DALConn.NullValue(r(8))
                            novo.WEB = DALConn.NullValue(r(10))
                            novo.Morada1 = DALConn.NullValue(r(11))
                            novo.TelefoneContacto = DALConn.NullValue(r(12))
                            novo.Localidade = DALConn.NullValue(r(13))
                            novo.EmailContacto = DALConn.NullValue(r(14))
                            novo.Pais = DALConn.NullValue(r(15))
                            novo.Fax = DALConn.NullValue(r(16))
                            novo.Email = DALConn.NullValue(r(18))
                            novo.Mercado = DALConn.NullValue(r(19))
                            novo.Servicos = DALConn.NullValue(r(20))
                            novo.Tabelas = DALConn.NullValue(r(21))
                            novo.NIF = DALConn.NullValue(r(22))
                            novo.Numero = DALConn.NullValue(r(23))
                            novo.ZonaNota1 = DALConn.NullValue(r(24))
                            novo.ZonaNota2 = DALConn.NullValue(r(25))
                            novo.ZonaCentro = DALConn.NullValue(r(26))
                            novo.ZonaOutros = DALConn.NullValue(r(27))
                            Exit For 'só uma ficha
                        Next

                        'anexos...

                        If novo IsNot Nothing Then
                            ' Links opens a second connection after this one has already closed.
                            novo.Links = Links(novo.ID)
                        End If


                    End If

                End Using
            End Using
        End Using
        Return novo
    End Function
    ''' <summary>
    ''' Returns the Link values of LinkItems rows of type LinkedFile whose LinkedRecordID equals ID.
    ''' Empty values are skipped, and when nothing matches the result is an empty list rather than
    ''' Nothing.
    ''' </summary>
    Private Function Links(ID As Integer) As List(Of String)
        Dim lst As New List(Of String)
        Using cnn As New VistaDBConnection(Me.cnnStr)
            cnn.Open()
            Using Cmd As New VistaDBCommand With {.Connection = cnn}
                Using Da As New VistaDBDataAdapter
                    Dim Ds As New DataSet
                    Da.SelectCommand = Cmd
                    Cmd.CommandText = "select Link from LinkItems where LinkType = 'LinkedFile' and  LinkedRecordID = @ID"

                    Da.SelectCommand.Parameters.AddWithValue("@ID", ID)
                    Da.Fill(Ds)
                    cnn.Close()
                    If Ds IsNot Nothing Then
                        For Each r As DataRow In Ds.Tables(0).AsEnumerable
                            Dim novo As String
                            novo = DALConn.NullValue(r(0))
                            If Not String.IsNullOrEmpty(novo) Then lst.Add(novo)
                        Next
                    End If
                End Using
            End Using
        End Using
        Return lst
    End Function

End Class
