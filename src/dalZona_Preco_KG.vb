' Maintains per-kilogram price rows keyed by four text parts, Servico, Zona, Cliente and Pacote,
' each row carrying two decimal prices, Preco_E and Preco_R. Each method takes a stored-procedure
' command from defaultDB, binds the key parts with empty or missing strings sent as DBNull, and
' executes it. Inserir and Alterar bind the same six values and differ only in the procedure
' called. Lista and Ficha both read through ver_Zona_Preco_KG and map DBNull columns back to
' Nothing: Lista for every row, Ficha for the first row matching the given key.
Imports Classes
Imports System.Data.Common
Imports Transportes.Global.Common.TextFormat

Public Class dalZona_Preco_KG
    Inherits dalBase

    Private Shared MinhaInstancia As dalZona_Preco_KG = Nothing
    ''' <summary>
    ''' Shadows hides any base member named GetInstance, so callers using
    ''' dalZona_Preco_KG.GetInstance get this shared object. It is created on the first call and
    ''' reused afterwards.
    ''' </summary>
    Public Shared Shadows Function GetInstance() As dalZona_Preco_KG

        'esta classe vai usar o desenho : Singleton 
        'Documentation:  http://en.wikipedia.org/wiki/Singleton_pattern
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New dalZona_Preco_KG
        End If
        Return MinhaInstancia

    End Function

    ''' <summary>
    ''' Example: a row with Servico "X", Zona "" and Pacote Nothing sends "X", DBNull and DBNull for
    ''' those parts, so blank and missing text are stored the same way. Prices are sent as they are,
    ''' with no null mapping.
    ''' </summary>
    Public Sub Inserir(umZona_Preco_KG As clsZona_Preco_KG)
        Using oCmd As DbCommand = defaultDB.GetStoredProcCommand("Inserir_Zona_Preco_KG")
            defaultDB.AddInParameter(oCmd, "Servico", DbType.String, If(Not String.IsNullOrEmpty(umZona_Preco_KG.Servico), umZona_Preco_KG.Servico, DBNull.Value))
            defaultDB.AddInParameter(oCmd, "Zona", DbType.String, If(Not String.IsNullOrEmpty(umZona_Preco_KG.Zona), umZona_Preco_KG.Zona, DBNull.Value))
            defaultDB.AddInParameter(oCmd, "Cliente", DbType.String, If(Not String.IsNullOrEmpty(umZona_Preco_KG.Cliente), umZona_Preco_KG.Cliente, DBNull.Value))
            defaultDB.AddInParameter(oCmd, "Pacote", DbType.String, If(Not String.IsNullOrEmpty(umZona_Preco_KG.Pacote), umZona_Preco_KG.Pacote, DBNull.Value))
            defaultDB.AddInParameter(oCmd, "Preco_E", DbType.Decimal, umZona_Preco_KG.Preco_E)
            defaultDB.AddInParameter(oCmd, "Preco_R", DbType.Decimal, umZona_Preco_KG.Preco_R)
            defaultDB.ExecuteNonQuery(oCmd)
        End Using
    End Sub
    ''' <summary>
    ''' Deletes by the four key parts alone, mapped to DBNull on the same rule as Inserir. A row
    ''' inserted with blank parts is therefore addressed by passing blank or Nothing for them.
    ''' </summary>
    Public Sub Eliminar(ByVal Servico As String, ByVal Zona As String, ByVal Cliente As String, ByVal Pacote As String)
        Using oCmd As DbCommand = defaultDB.GetStoredProcCommand("Eliminar_Zona_Preco_KG")
            defaultDB.AddInParameter(oCmd, "Servico", DbType.String, If(Not String.IsNullOrEmpty(Servico), Servico, DBNull.Value))
            defaultDB.AddInParameter(oCmd, "Zona", DbType.String, If(Not String.IsNullOrEmpty(Zona), Zona, DBNull.Value))
            defaultDB.AddInParameter(oCmd, "Cliente", DbType.String, If(Not String.IsNullOrEmpty(Cliente), Cliente, DBNull.Value))
            defaultDB.AddInParameter(oCmd, "Pacote", DbType.String, If(Not String.IsNullOrEmpty(Pacote), Pacote, DBNull.Value))
            defaultDB.ExecuteNonQuery(oCmd)
        End Using
    End Sub
    ''' <summary>
    ''' Sends the same six values, with the same mapping, as Inserir, so the two must be kept in
    ''' step when a field is added.
    ''' </summary>
    Public Sub Alterar(umZona_Preco_KG As clsZona_Preco_KG)
        Using oCmd As DbCommand = defaultDB.GetStoredProcCommand("Alterar_Zona_Preco_KG")
            defaultDB.AddInParameter(oCmd, "Servico", DbType.String, If(Not String.IsNullOrEmpty(umZona_Preco_KG.Servico), umZona_Preco_KG.Servico, DBNull.Value))
            defaultDB.AddInParameter(oCmd, "Zona", DbType.String, If(Not String.IsNullOrEmpty(umZona_Preco_KG.Zona), umZona_Preco_KG.Zona, DBNull.Value))
            defaultDB.AddInParameter(oCmd, "Cliente", DbType.String, If(Not String.IsNullOrEmpty(umZona_Preco_KG.Cliente), umZona_Preco_KG.Cliente, DBNull.Value))
            defaultDB.AddInParameter(oCmd, "Pacote", DbType.String, If(Not String.IsNullOrEmpty(umZona_Preco_KG.Pacote), umZona_Preco_KG.Pacote, DBNull.Value))
            defaultDB.AddInParameter(oCmd, "Preco_E", DbType.Decimal, umZona_Preco_KG.Preco_E)
            defaultDB.AddInParameter(oCmd, "Preco_R", DbType.Decimal, umZona_Preco_KG.Preco_R)
            defaultDB.ExecuteNonQuery(oCmd)
        End Using
    End Sub
    ''' <summary>
    ''' Reads every row through ver_Zona_Preco_KG without binding any key parts. Returns an empty
    ''' list, not Nothing, when there are no rows.
    ''' </summary>
    Public Function Lista() As List(Of clsZona_Preco_KG)
        Dim lst As New List(Of clsZona_Preco_KG)

        Using registos As IDataReader = defaultDB.ExecuteReader("ver_Zona_Preco_KG")

            If registos IsNot Nothing Then
                Dim umZona_Preco_KG As clsZona_Preco_KG
                While registos.Read
                    umZona_Preco_KG = New clsZona_Preco_KG

                    ' Each column holding DBNull is assigned Nothing, so a blank key part read
                    ' back is Nothing rather than an empty string. This matches how Inserir stored
                    ' it.
                    umZona_Preco_KG.Servico = IIf(registos("Servico") Is DBNull.Value, Nothing, registos("Servico"))
                    umZona_Preco_KG.Zona = IIf(registos("Zona") Is DBNull.Value, Nothing, registos("Zona"))
                    umZona_Preco_KG.Cliente = IIf(registos("Cliente") Is DBNull.Value, Nothing, registos("Cliente"))
                    umZona_Preco_KG.Pacote = IIf(registos("Pacote") Is DBNull.Value, Nothing, registos("Pacote"))
                    umZona_Preco_KG.Preco_E = IIf(registos("Preco_E") Is DBNull.Value, Nothing, registos("Preco_E"))
                    umZona_Preco_KG.Preco_R = IIf(registos("Preco_R") Is DBNull.Value, Nothing, registos("Preco_R"))
                    lst.Add(umZona_Preco_KG)

                End While

            End If

        End Using
        Return lst
    End Function
    ''' <summary>
    ''' Returns the first row the procedure gives for the four key parts, or Nothing when it gives
    ''' none. Any further rows are ignored because Read is called only once.
    ''' </summary>
    Public Function Ficha(ByVal Servico As String, ByVal Zona As String, ByVal Cliente As String, ByVal Pacote As String) As clsZona_Preco_KG
        Dim umZona_Preco_KG As clsZona_Preco_KG = Nothing

        Using oCmd As DbCommand = defaultDB.GetStoredProcCommand("ver_Zona_Preco_KG")
            ' Like Inserir and Eliminar, empty strings are turned into DBNull, so a row saved with
            ' blank parts is found.
            defaultDB.AddInParameter(oCmd, "Servico", DbType.String, If(Not String.IsNullOrEmpty(Servico), Servico, DBNull.Value))
            defaultDB.AddInParameter(oCmd, "Zona", DbType.String, If(Not String.IsNullOrEmpty(Zona), Zona, DBNull.Value))
            defaultDB.AddInParameter(oCmd, "Cliente", DbType.String, If(Not String.IsNullOrEmpty(Cliente), Cliente, DBNull.Value))
            defaultDB.AddInParameter(oCmd, "Pacote", DbType.String, If(Not String.IsNullOrEmpty(Pacote), Pacote, DBNull.Value))

            Using registos As IDataReader = defaultDB.ExecuteReader(oCmd)

                If registos IsNot Nothing Then
                    If registos.Read Then
                        umZona_Preco_KG = New clsZona_Preco_KG

                        umZona_Preco_KG.Servico = IIf(registos("Servico") Is DBNull.Value, Nothing, registos("Servico"))
                        umZona_Preco_KG.Zona = IIf(registos("Zona") Is DBNull.Value, Nothing, registos("Zona"))
                        umZona_Preco_KG.Cliente = IIf(registos("Cliente") Is DBNull.Value, Nothing, registos("Cliente"))
                        umZona_Preco_KG.Pacote = IIf(registos("Pacote") Is DBNull.Value, Nothing, registos("Pacote"))
                        umZona_Preco_KG.Preco_E = IIf(registos("Preco_E") Is DBNull.Value, Nothing, registos("Preco_E"))
                        umZona_Preco_KG.Preco_R = IIf(registos("Preco_R") Is DBNull.Value, Nothing, registos("Preco_R"))

                    End If
                End If
            End Using
        End Using
        Return umZona_Preco_KG
    End Function

End Class
