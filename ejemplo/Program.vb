Imports System.Globalization
Imports sentCotizacion

Module Program

    Sub Main()
        ' The "/" in the date format below is replaced by the current culture's date separator, so
        ' es-PY is set first to keep the text in dd/MM/yyyy form.
        CultureInfo.CurrentCulture = New CultureInfo("es-PY")
        Dim cotizacion As New Cotizacion
        Dim hoy As String = Today.ToString("dd/MM/yyyy")
        Console.WriteLine("Insertar: " & cotizacion.Insertar(hoy, 1, 1, 1, 6850, 6800))
        Console.WriteLine("ExisteCotizacionDeHoy: " & cotizacion.ExisteCotizacionDeHoy(hoy, 1, 1))
        Console.WriteLine("Modificar: " & cotizacion.Modificar(hoy, 1, 1, 1, 6900, 6850))
        For Each fila As DataRow In cotizacion.CargarCotizacion(1, 1, 2).Tables(0).Rows
            Console.WriteLine("CargarCotizacion: " & String.Join(" | ", fila.ItemArray))
        Next
        For Each fila As DataRow In cotizacion.DsRecuperarRegistro(1).Tables(0).Rows
            Console.WriteLine("DsRecuperarRegistro: " & String.Join(" | ", fila.ItemArray))
        Next
        ' Deletes the row inserted above, so the program can insert again when run a second time
        ' on the same day.
        Console.WriteLine("Eliminar: " & cotizacion.Eliminar(hoy, 1, 1))
    End Sub
End Module
