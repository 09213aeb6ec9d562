' Maintains job-title records through the Enterprise Library Database held in DALConn.defaultDB.
' Each write builds a stored-procedure command with the single Cargo parameter and executes it.
' Reads copy the Cargo column from an IDataReader into clsCargos objects, turning DBNull into
' Nothing.
Imports Classes
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data
Imports Transportes.Global.Common
Imports System.Data.SqlClient

Public Class dalCargos : Inherits dalBase
    Private Shared MinhaInstancia As dalCargos

    ''' <summary>
    ''' Uses its own instance field, separate from dalBase's, so this method and dalBase.GetInstance
    ''' return different objects.
    ''' </summary>
    Public Shared Function GetInstance() As dalCargos

        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New dalCargos
        End If
        Return MinhaInstancia
    End Function

    Public Sub Inserir(ByVal umCargo As Classes.clsCargos)

        Using cmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Inserir_Cargo")
            DALConn.defaultDB.AddInParameter(cmd, "Cargo", DbType.String, umCargo.Cargo)
            DALConn.defaultDB.ExecuteNonQuery(cmd)
        End Using

    End Sub

    Public Sub Eliminar(ByVal Cargo As String)

        Using cmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Eliminar_Cargo")
            DALConn.defaultDB.AddInParameter(cmd, "Cargo", DbType.String, Cargo)
            DALConn.defaultDB.ExecuteNonQuery(cmd)
        End Using

    End Sub

    Public Sub Alterar(ByVal umCargo As Classes.clsCargos)

        ' Only Cargo is sent, the same single value that Inserir sends, so Alterar_Cargo receives
        ' no separate old and new value.
        Using cmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Alterar_Cargo")
            DALConn.defaultDB.AddInParameter(cmd, "Cargo", DbType.String, umCargo.Cargo)
            DALConn.defaultDB.ExecuteNonQuery(cmd)
        End Using

    End Sub
    Public Function Lista() As List(Of Classes.clsCargos)

        Dim Resultado As New List(Of Classes.clsCargos)

        ' Ver_Cargos is called with no parameter values. Disposing the reader at the end of the
        ' Using releases its connection.
        Using dr As IDataReader = DALConn.defaultDB.ExecuteReader("Ver_Cargos")

            If dr IsNot Nothing Then
                Dim Cargo As clsCargos
                While dr.Read
                    Cargo = New Classes.clsCargos
                    ' IIf evaluates both branches before choosing, which is harmless here. A
                    ' DBNull value becomes Nothing, and CStr(Nothing) stays Nothing.
                    Cargo.Cargo = CStr(IIf(dr("Cargo") Is System.DBNull.Value, Nothing, dr("Cargo")))
                    Resultado.Add(Cargo)
                End While
            End If
        End Using

        Return Resultado
    End Function

    Public Function Ficha(ByVal Cargo As String) As Classes.clsCargos
        Dim Umcargo As Classes.clsCargos = Nothing
        Using cmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Ver_Cargo")
            DALConn.defaultDB.AddInParameter(cmd, "Cargo", DbType.String, Cargo)
            Using rd As IDataReader = DALConn.defaultDB.ExecuteReader(cmd)
                ' Only the first row is read. With no rows, Umcargo stays Nothing.
                If rd IsNot Nothing AndAlso rd.Read Then
                    Umcargo = New Classes.clsCargos
                    Umcargo.Cargo = CStr(IIf(rd("Cargo") Is System.DBNull.Value, Nothing, rd("Cargo")))
                End If
            End Using
        End Using
        Return Umcargo
    End Function
End Class
