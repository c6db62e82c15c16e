Imports PriroDex
''' <summary>Calls a few jobs of Promociones against the database named in App.config.</summary>
Module Program
    Sub Main()
        Dim promociones As New Promociones()
        Console.WriteLine("Product 1 has promotions: " & promociones.ExistePROMOCIONES("1", 1))
        Console.WriteLine("Product 2 has promotions: " & promociones.ExistePROMOCIONES("2", 1))
        For Each row As DataRow In promociones.CargarPROMOCIONES(1, 2, 1).Tables(0).Rows
            Console.WriteLine("Promotion " & row("CODPROMOCION") & ": " & row("DESDEFECHA") & " - " & row("HASTAFECHA") &
                              ", from " & row("cantidadPro") & " units, " & row("IMPORTE").ToString().Trim() & " " & row("NUMMONEDA"))
        Next
        Dim dr = promociones.ExisteProductoEnPromocion("1", "2026-06-15", "10", "1", "1", "1")
        While dr.Read()
            Console.WriteLine("A sale of 10 of product 1 gets the tier from " & dr("cantidadPro") & " units, " & dr("IMPORTE").ToString().Trim())
        End While
        dr.Close()
    End Sub
End Module
