Imports DAL

''' <summary>
''' The library's example: the connection string PackGestConnection comes from App.config, as in the company's programs.
''' </summary>
Module Programa
    ''' <summary>
    ''' Runs three lookups in order (countries, one waybill, a login) and prints each result to the
    ''' console.
    ''' </summary>
    Sub Main()
        Console.WriteLine("Countries:")
        For Each pais In dalPaises.GetInstance().Lista()
            Console.WriteLine($"  {pais.Pais} {pais.Nome} (EU: {pais.UE})")
        Next

        ' The result is used without a Nothing check, so if no waybill is found the next line
        ' throws.
        Dim carta = dalCartas_Porte.GetInstance().Ficha(7, "A")
        Console.WriteLine($"Waybill {carta.CartaPorte} of {carta.Data:yyyy-MM-dd HH:mm}: {carta.NomeRemetente} to {carta.NomeDestinatario}, {carta.CidadeDestinatario}")
        Console.WriteLine($"  state {carta.Estado}, {carta.Pacotes.Count} packages, {carta.Total_Kgs} kg, total {carta.Total}")

        Dim utilizador = dalUtilizadores.GetInstance().Login("cliente1", "segredo", "Example", "1.0")
        ' Indexing ContasTerceiros(0) needs at least one entry, and String.Join needs Cargos set;
        ' otherwise this line throws.
        Console.WriteLine($"Logged in {utilizador.Username}: {utilizador.Nome}, {utilizador.Localidade}, roles {String.Join(", ", utilizador.Cargos)}, third-party account {utilizador.ContasTerceiros(0).Conta} ({utilizador.ContasTerceiros(0).PaisNome})")
        ' A second login with a different password; the If treats a Nothing result as no account.
        Console.WriteLine($"  wrong password: {If(dalUtilizadores.GetInstance().Login("cliente1", "errada", "Example", "1.0") Is Nothing, "no account", "an account")}")
    End Sub
End Module
