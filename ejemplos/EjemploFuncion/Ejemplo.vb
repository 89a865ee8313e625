' Ejemplo: otro programa del ERP consulta el stock y la descripción de un producto.
'   mono bin/EjemploFuncion.exe 7840001
Module Ejemplo

    Sub Main(ByVal argumentos As String())
        Dim f As New Funcion.Funcion
        Dim codigoBarra As String = If(argumentos.Length > 0, argumentos(0), "7840001")
        Console.WriteLine("Producto: " & f.Descripcion_Tabla("DESPRODUCTO", "PRODUCTOS", "CODIGOBARRA", codigoBarra, 1))
        Console.WriteLine("Stock al " & Today.ToShortDateString & ": " & f.StockActual(1, "000", "999", Today.ToShortDateString, codigoBarra))
    End Sub

End Module
