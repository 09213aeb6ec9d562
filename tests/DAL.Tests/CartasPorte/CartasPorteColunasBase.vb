Imports DAL
Imports Classes

''' <summary>Base of the COD, DAC, label, external-number, delivery and insurance tests: the waybill class and the wide table shapes its mappings read.</summary>
Public MustInherit Class CartasPorteColunasBase
    Inherits TesteServidor

    Protected Shared Function Cp() As dalCartas_Porte
        Return dalCartas_Porte.GetInstance()
    End Function

    ''' <summary>The columns the waybill mappings read: clsCarta_Porte_Cliente's names and those named otherwise.</summary>
    Protected Shared ReadOnly ColunasCP As String() = GetType(clsCarta_Porte_Cliente).GetProperties().Select(Function(p) p.Name).Concat(
        "Conta_Faturacao Desconto_Seguro_Nacional Desconto_Seguro_Internacional Pais ServicoNome FacturarContador EnviarExportacao PaisNomeRemetente PaisNomeDestinatario Filial CartaPorte".Split(" "c)).ToArray()

    ''' <summary>The columns of the COD/DAC lists grouped by customer.</summary>
    Protected Shared ReadOnly ColunasCOD As String() =
        "Username Nome_Cliente Carta_Porte Serie Data Nome NomeRemetente NomeDestinatario CidadeDestinatario Valor Data_Entrada Caso Observacoes Documento_Assinado Data_Entrega_Cliente Assinatura Pedido_Documento_Observacoes DAC Meio_Pagamento_Entrada Meio_Pagamento_Saida Num_Carta_Porte_Ext FilialDestino".Split(" "c)

    ''' <summary>
    ''' A table with these columns and those the rows name; each row is name, value, name, value...;
    ''' a column takes the type of its first value (String when it has none); Nothing is DBNull.
    ''' </summary>
    Protected Shared Function Larga(colunas As IEnumerable(Of String), ParamArray linhas()() As Object) As DataTable
        Dim t As New DataTable()
        For Each n In colunas.Concat(linhas.SelectMany(Function(l) l.Where(Function(x, i) i Mod 2 = 0).Select(Function(x) CStr(x)))).Distinct(StringComparer.OrdinalIgnoreCase)
            Dim v = linhas.Select(Function(l) Celula(l, n)).FirstOrDefault(Function(x) x IsNot Nothing)
            t.Columns.Add(n, If(v Is Nothing, GetType(String), v.GetType()))
        Next
        For Each l In linhas
            Dim r = t.NewRow()
            For i = 0 To l.Length - 1 Step 2
                r(CStr(l(i))) = If(l(i + 1), DBNull.Value)
            Next
            t.Rows.Add(r)
        Next
        Return t
    End Function

    Protected Shared Function Linhas(ParamArray l()() As Object) As DataTable
        Return Larga(Array.Empty(Of String)(), l)
    End Function

    Private Shared Function Celula(l As Object(), nome As String) As Object
        For i = 0 To l.Length - 1 Step 2
            If String.Equals(CStr(l(i)), nome, StringComparison.OrdinalIgnoreCase) Then Return l(i + 1)
        Next
        Return Nothing
    End Function
End Class
