Imports System.IO
Imports System.Xml.Serialization

Namespace Common.TextFormat
    ''' <summary>
    ''' Turns an object into the XML text that the stored procedures receive as a parameter.
    ''' </summary>
    Public NotInheritable Class TextFormatHelper
        Public Shared Function SerializeObject(Of T)(Objeto As T) As String
            Return Serializar(GetType(T), Objeto)
        End Function

        Public Shared Function SerializeObject(Objeto As Object) As String
            Return Serializar(Objeto.GetType(), Objeto)
        End Function

        Private Shared Function Serializar(Tipo As Type, Objeto As Object) As String
            Using sw As New StringWriter()
                Dim xs As New XmlSerializer(Tipo)
                xs.Serialize(sw, Objeto)
                Return sw.ToString()
            End Using
        End Function
    End Class
End Namespace
