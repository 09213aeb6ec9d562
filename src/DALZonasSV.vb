' Inserts one zone row through the Inserir_Zona_SV stored procedure, passing the same eight
' parameters as dalZonasOntime through DALConn.defaultDB. GetInstance creates one shared instance
' the first time it is called and reuses it.
Imports System.Data.Common

Public Class dalZonasSV
    Inherits dalBase
    Private Shared MinhaInstancia As dalZonasSV
    Public Shared Function GetInstance() As dalZonasSV
        If MinhaInstancia Is Nothing Then MinhaInstancia = New dalZonasSV
        Return MinhaInstancia
    End Function
    Public Sub Inserir(umaZona As Classes.ZonasSV)

        Using cmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Inserir_Zona_SV")
            ' A null or empty property is sent as DBNull.Value and any other text is sent
            ' unchanged. For example, a blank CodigoZona reaches the procedure as NULL, not as an
            ' empty string.
            DALConn.defaultDB.AddInParameter(cmd, "CodigoPostal", DbType.String, If(Not String.IsNullOrEmpty(umaZona.CodigoPostal), umaZona.CodigoPostal, DBNull.Value))
            DALConn.defaultDB.AddInParameter(cmd, "Pais", DbType.String, If(Not String.IsNullOrEmpty(umaZona.Pais), umaZona.Pais, DBNull.Value))
            DALConn.defaultDB.AddInParameter(cmd, "CodigoDelegacao", DbType.String, If(Not String.IsNullOrEmpty(umaZona.CodigoDelegacao), umaZona.CodigoDelegacao, DBNull.Value))
            DALConn.defaultDB.AddInParameter(cmd, "CodigoPostalDelegacao", DbType.String, If(Not String.IsNullOrEmpty(umaZona.CodigoPostalDelegacao), umaZona.CodigoPostalDelegacao, DBNull.Value))
            DALConn.defaultDB.AddInParameter(cmd, "CodigoZona", DbType.String, If(Not String.IsNullOrEmpty(umaZona.CodigoZona), umaZona.CodigoZona, DBNull.Value))
            DALConn.defaultDB.AddInParameter(cmd, "NomeDelegacao", DbType.String, If(Not String.IsNullOrEmpty(umaZona.NomeDelegacao), umaZona.NomeDelegacao, DBNull.Value))
            DALConn.defaultDB.AddInParameter(cmd, "CidadeDelegacao", DbType.String, If(Not String.IsNullOrEmpty(umaZona.CidadeDelegacao), umaZona.CidadeDelegacao, DBNull.Value))
            DALConn.defaultDB.AddInParameter(cmd, "ZonaReparto", DbType.String, If(Not String.IsNullOrEmpty(umaZona.ZonaReparto), umaZona.ZonaReparto, DBNull.Value))
            ' Executes the insert without reading any result, so the caller learns of failure only
            ' through an exception.
            DALConn.defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub
End Class
