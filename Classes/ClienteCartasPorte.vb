Imports System.ComponentModel

''' <summary>
''' Client contact and address strings together with that client's collection of CartasPorte.
''' </summary>
Public Class ClienteCartasPorte
    Public Property Codigo_Postal As String
    Public Property Localidade As String
    Public Property Pais As String
    Public Property Telefone As String
    Public Property Email As String
    Public Property Contacto As String
    Public Property Filial As String
    ''' <summary>
    ''' BindingList raises ListChanged on add and remove so bound controls refresh; it is Nothing
    ''' until assigned.
    ''' </summary>
    Public Property CartasPorte As BindingList(Of clsSCartas_Porte)
    Public Property Nome As String
    Public Property Username As String
    Public Property Morada As String
End Class
