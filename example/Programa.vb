Imports DAL

''' <summary>
''' The library's example: the connection string PackGestConnection comes from App.config, as in the company's programs.
''' </summary>
Module Programa
    Sub Main()
        Console.WriteLine("Countries:")
        For Each pais In dalPaises.GetInstance().Lista()
            Console.WriteLine($"  {pais.Pais} {pais.Nome} (EU: {pais.UE})")
        Next

        Dim carta = dalCartas_Porte.GetInstance().Ficha(7, "A")
        Console.WriteLine($"Waybill {carta.CartaPorte} of {carta.Data:yyyy-MM-dd HH:mm}: {carta.NomeRemetente} to {carta.NomeDestinatario}, {carta.CidadeDestinatario}")
        Console.WriteLine($"  state {carta.Estado}, {carta.Pacotes.Count} packages, {carta.Total_Kgs} kg, total {carta.Total}")
    End Sub
End Module
