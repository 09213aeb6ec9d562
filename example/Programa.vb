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
    End Sub
End Module
