' Maps packages tied to a Carta_Porte and Serie pair between clsCP_Pacotes objects and stored
' procedures for insert, delete, update, list and single lookup. Callers obtain the shared
' instance through GetInstance. Inserir and the two-key Eliminar run on a SqlConnection and
' SqlTransaction the caller supplies, so they can join a larger unit of work. The remaining
' methods go through DALConn.defaultDB and take no connection from the caller. Reads turn DBNull
' columns into Nothing, and writes turn Nothing or empty strings into DBNull, so blanks travel as
' database nulls in both directions.
Imports System.Data.SqlClient
Imports Classes

Public Class dalCP_Pacotes
    Inherits DAL.dalBase

    ''' <summary>
    ''' Single shared instance, created on the first GetInstance call and reused afterwards.
    ''' </summary>
    Private Shared MinhaInstancia As dalCP_Pacotes

    Public Shared Function GetInstance() As dalCP_Pacotes
        If (MinhaInstancia Is Nothing) Then
            MinhaInstancia = New dalCP_Pacotes()
        End If
        Return MinhaInstancia
    End Function

    ''' <summary>
    ''' Inserts one package on the caller's open connection and transaction; nothing is committed or
    ''' rolled back here, so the caller decides whether the row persists.
    ''' </summary>
    Public Sub Inserir(ByVal umCP_Pacote As clsCP_Pacotes, cnn As SqlConnection, trans As SqlTransaction)
        Using cmd As New SqlCommand("Inserir_CP_Pacotes", cnn, trans)
            With cmd
                .CommandType = CommandType.StoredProcedure

                .Parameters.AddWithValue("@Carta_Porte", umCP_Pacote.Carta_Porte)
                ' A Serie, Tipo_Pacote or Descricao that is Nothing or empty is sent as DBNull, so
                ' blanks reach the database as nulls.
                .Parameters.AddWithValue("@Serie", If(String.IsNullOrEmpty(umCP_Pacote.Serie), System.DBNull.Value, umCP_Pacote.Serie))
                .Parameters.AddWithValue("@Id_Pacote", umCP_Pacote.Id_Pacote)
                .Parameters.AddWithValue("@Tipo_Pacote", If(String.IsNullOrEmpty(umCP_Pacote.Tipo_Pacote), System.DBNull.Value, umCP_Pacote.Tipo_Pacote))
                .Parameters.AddWithValue("@Descricao", If(String.IsNullOrEmpty(umCP_Pacote.Descricao), System.DBNull.Value, umCP_Pacote.Descricao))
                .Parameters.AddWithValue("@Peso", umCP_Pacote.Peso)
                .Parameters.AddWithValue("@Comprimento", umCP_Pacote.Comprimento)
                .Parameters.AddWithValue("@Largura", umCP_Pacote.Largura)
                .Parameters.AddWithValue("@Altura", umCP_Pacote.Altura)
                .Parameters.AddWithValue("@Preco", umCP_Pacote.Preco)
                ' The parameter is named @Peso_V, while the read methods expect a column named
                ' PesoV, so renaming either side needs a matching change in the stored procedures.
                .Parameters.AddWithValue("@Peso_V", umCP_Pacote.PesoV)

                .ExecuteNonQuery()
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Deletes a single package identified by all three keys, running inside the given transaction
    ''' when one is passed and as a standalone statement otherwise.
    ''' </summary>
    Public Sub Eliminar(Carta_Porte As Integer, Serie As String, Id_Pacote as short, Optional ByVal trans As Data.Common.DbTransaction = Nothing)
        Using cmd = DALConn.defaultDB.GetStoredProcCommand("Eliminar_CP_Pacote")
            DALConn.defaultDB.AddInParameter(cmd, "Carta_Porte", DbType.Int32, Carta_Porte)
            DALConn.defaultDB.AddInParameter(cmd, "Serie", DbType.String, Serie)
            DALConn.defaultDB.AddInParameter(cmd, "Id_Pacote", DbType.Int16, Id_Pacote)
            If (trans Is Nothing) Then
                DALConn.defaultDB.ExecuteNonQuery(cmd)
            Else
                DALConn.defaultDB.ExecuteNonQuery(cmd, trans)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Passes only Carta_Porte and Serie, with no package id, so the procedure is addressed by the
    ''' whole pair rather than by one package; it runs on the caller's connection and transaction.
    ''' </summary>
    Public Sub Eliminar(Carta_Porte As Integer, Serie As String, cnn As SqlConnection, trans As SqlTransaction)
        Using cmd As New SqlCommand("Eliminar_CP_Pacotes", cnn, trans)
            With cmd
                .CommandType = CommandType.StoredProcedure

                .Parameters.AddWithValue("@Carta_Porte", Carta_Porte)
                ' Unlike Inserir, Serie is passed as given, without the empty-to-DBNull
                ' conversion.
                .Parameters.AddWithValue("@Serie", Serie)

                .ExecuteNonQuery()
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Updates one package with the same blank-to-DBNull rule as Inserir, but outside any
    ''' transaction.
    ''' </summary>
    Public Sub Alterar(ByVal umCP_Pacote As clsCP_Pacotes)
        Using cmd = DALConn.defaultDB.GetStoredProcCommand("Alterar_CP_Pacote")
            DALConn.defaultDB.AddInParameter(cmd, "@Carta_Porte", DbType.Int32, umCP_Pacote.Carta_Porte)
            DALConn.defaultDB.AddInParameter(cmd, "@Serie", DbType.String, IIf(String.IsNullOrEmpty(umCP_Pacote.Serie), System.DBNull.Value, umCP_Pacote.Serie))
            DALConn.defaultDB.AddInParameter(cmd, "@Id_Pacote", DbType.Int16, umCP_Pacote.Id_Pacote)
            DALConn.defaultDB.AddInParameter(cmd, "@Tipo_Pacote", DbType.String, IIf(String.IsNullOrEmpty(umCP_Pacote.Tipo_Pacote), System.DBNull.Value, umCP_Pacote.Tipo_Pacote))
            DALConn.defaultDB.AddInParameter(cmd, "@Descricao", DbType.String, IIf(String.IsNullOrEmpty(umCP_Pacote.Descricao), System.DBNull.Value, umCP_Pacote.Descricao))
            DALConn.defaultDB.AddInParameter(cmd, "@Peso", DbType.Decimal, umCP_Pacote.Peso)
            DALConn.defaultDB.AddInParameter(cmd, "@Comprimento", DbType.Decimal, umCP_Pacote.Comprimento)
            DALConn.defaultDB.AddInParameter(cmd, "@Largura", DbType.Decimal, umCP_Pacote.Largura)
            DALConn.defaultDB.AddInParameter(cmd, "@Altura", DbType.Decimal, umCP_Pacote.Altura)
            DALConn.defaultDB.AddInParameter(cmd, "@Preco", DbType.Decimal, umCP_Pacote.Preco)
            DALConn.defaultDB.AddInParameter(cmd, "@Peso_V", DbType.Decimal, umCP_Pacote.PesoV)
            DALConn.defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub

    ''' <summary>
    ''' Builds one clsCP_Pacotes per row returned by ver_CP_Pacotes for the pair; with no rows the
    ''' result is an empty list, not Nothing.
    ''' </summary>
    Public Function Lista(Carta_Porte As Integer, Serie As String) As List(Of clsCP_Pacotes)
        Dim listaPacotes As New List(Of clsCP_Pacotes)
        Using cmd = DALConn.defaultDB.GetStoredProcCommand("ver_CP_Pacotes")
            DALConn.defaultDB.AddInParameter(cmd, "Carta_Porte", DbType.Int32, Carta_Porte)
            DALConn.defaultDB.AddInParameter(cmd, "Serie", DbType.String, Serie)
            Using dr As IDataReader = DALConn.defaultDB.ExecuteReader(cmd)
                If dr IsNot Nothing Then
                    Dim umCP_Pacote As clsCP_Pacotes
                    While dr.Read
                        umCP_Pacote = New clsCP_Pacotes
                        With umCP_Pacote
                            ' Each DBNull column becomes Nothing; VB turns Nothing into the
                            ' default of a value-typed property, so if Peso is numeric, a null
                            ' Peso reads back as 0, the same as a stored zero.
                            .Carta_Porte = IIf(dr("Carta_Porte") Is DBNull.Value, Nothing, dr("Carta_Porte"))
                            .Serie = IIf(dr("Serie") Is DBNull.Value, Nothing, dr("Serie"))
                            .Id_Pacote = IIf(dr("Id_Pacote") Is DBNull.Value, Nothing, dr("Id_Pacote"))
                            .Tipo_Pacote = IIf(dr("Tipo_Pacote") Is DBNull.Value, Nothing, dr("Tipo_Pacote"))
                            .Descricao = IIf(dr("Descricao") Is DBNull.Value, Nothing, dr("Descricao"))
                            .Peso = IIf(dr("Peso") Is DBNull.Value, Nothing, dr("Peso"))
                            .Comprimento = IIf(dr("Comprimento") Is DBNull.Value, Nothing, dr("Comprimento"))
                            .Largura = IIf(dr("Largura") Is DBNull.Value, Nothing, dr("Largura"))
                            .Altura = IIf(dr("Altura") Is DBNull.Value, Nothing, dr("Altura"))
                            .Preco = IIf(dr("Preco") Is DBNull.Value, Nothing, dr("Preco"))
                            .PesoV = IIf(dr("PesoV") Is DBNull.Value, Nothing, dr("PesoV"))
                            ' Carta_Porte_Ext, Estado and BarCode are filled only here and not in
                            ' Ficha, so ver_CP_Pacotes must return these columns or reading them
                            ' throws.
                            .Carta_Porte_Ext = IIf(dr("Carta_Porte_Ext") Is DBNull.Value, Nothing, dr("Carta_Porte_Ext"))
                            .Estado = IIf(dr("Estado") Is DBNull.Value, Nothing, dr("Estado"))
                            .BarCode = IIf(dr("BarCode") Is DBNull.Value, Nothing, dr("Barcode"))
                        End With
                        listaPacotes.Add(umCP_Pacote)
                    End While
                End If
            End Using
        End Using
        Return listaPacotes
    End Function

    ''' <summary>
    ''' Loads one package from the first row returned for the three keys and ignores any further
    ''' rows; returns Nothing when no row comes back.
    ''' </summary>
    Public Function Ficha(Carta_Porte As Integer, Serie As String, Id_Pacote As Short) As clsCP_Pacotes
        Dim umCP_Pacote As clsCP_Pacotes = Nothing
        Using cmd = DALConn.defaultDB.GetStoredProcCommand("ver_CP_Pacote")
            DALConn.defaultDB.AddInParameter(cmd, "Carta_Porte", DbType.Int32, Carta_Porte)
            DALConn.defaultDB.AddInParameter(cmd, "Serie", DbType.String, Serie)
            DALConn.defaultDB.AddInParameter(cmd, "Id_Pacote", DbType.Int32, Id_Pacote)
            Using dr As IDataReader = DALConn.defaultDB.ExecuteReader(cmd)
                If dr IsNot Nothing AndAlso dr.Read Then
                    umCP_Pacote = New clsCP_Pacotes()
                    With umCP_Pacote
                        .Carta_Porte = IIf(dr("Carta_Porte") Is DBNull.Value, Nothing, dr("Carta_Porte"))
                        .Serie = IIf(dr("Serie") Is DBNull.Value, Nothing, dr("Serie"))
                        .Id_Pacote = IIf(dr("Id_Pacote") Is DBNull.Value, Nothing, dr("Id_Pacote"))
                        .Tipo_Pacote = IIf(dr("Tipo_Pacote") Is DBNull.Value, Nothing, dr("Tipo_Pacote"))
                        .Descricao = IIf(dr("Descricao") Is DBNull.Value, Nothing, dr("Descricao"))
                        .Peso = IIf(dr("Peso") Is DBNull.Value, Nothing, dr("Peso"))
                        .Comprimento = IIf(dr("Comprimento") Is DBNull.Value, Nothing, dr("Comprimento"))
                        .Largura = IIf(dr("Largura") Is DBNull.Value, Nothing, dr("Largura"))
                        .Altura = IIf(dr("Altura") Is DBNull.Value, Nothing, dr("Altura"))
                        .Preco = IIf(dr("Preco") Is DBNull.Value, Nothing, dr("Preco"))
                        .PesoV = IIf(dr("PesoV") Is DBNull.Value, Nothing, dr("PesoV"))
                    End With
                End If
            End Using
        End Using
        Return umCP_Pacote
    End Function

End Class
