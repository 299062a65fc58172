Imports System.Data.SqlClient
Imports System.Globalization
Imports sentCotizacion
Imports Xunit

' Each test uses its own company, so no test sees another's rows.
Public Class CotizacionPruebas

    ''' <summary>
    ''' xUnit builds a new class instance for each test, so each test gets its own Cotizacion.
    ''' </summary>
    Dim cotizacion As New Cotizacion

    Shared Sub New()
        ' The shared constructor runs once, so one stub server on port 14331 serves all tests, and
        ' the variable set next is what ABD.Abrir reads to connect.
        SqlServer.Servidor.Iniciar(14331, IO.Path.Combine(AppContext.BaseDirectory, "Cotizacion.sql"))
        Environment.SetEnvironmentVariable("SENTCOTIZACION_CONEXION", "Server=127.0.0.1,14331;User ID=sa;Password=sa")
    End Sub

    ''' <summary>
    ''' The day-first dates used below are written for es-PY, which each test sets again here.
    ''' </summary>
    Public Sub New()
        CultureInfo.CurrentCulture = New CultureInfo("es-PY")
    End Sub

    <Fact>
    Public Sub InsertarRegistraElDiaUnaSolaVez()
        Assert.False(cotizacion.ExisteCotizacionDeHoy("15/12/2026", 1, 10))
        Assert.True(cotizacion.Insertar("15/12/2026", 1, 1, 10, 6850, 6800))
        Assert.True(cotizacion.ExisteCotizacionDeHoy("15/12/2026", 1, 10))
        ' A second insert with the same arguments is expected to fail with SqlException.
        Assert.Throws(Of SqlException)(Function() cotizacion.Insertar("15/12/2026", 1, 1, 10, 6850, 6800))
    End Sub

    <Fact>
    Public Sub ModificarCambiaLosFactores()
        ' A month-first culture: the dates sent are still es-PY.
        CultureInfo.CurrentCulture = New CultureInfo("en-US")
        cotizacion.Insertar("15/12/2026", 1, 1, 11, 6850, 6800)
        Assert.True(cotizacion.Modificar("15/12/2026", 1, 1, 11, 7000, 6900))
        Dim fila As DataRow = cotizacion.CargarCotizacion(11, 1, 0).Tables(0).Rows(0)
        ' Ten characters wide with no decimals, because CargarCotizacion got 0 as its last
        ' argument; with 2, the other test expects "   6850.00".
        Assert.Equal("      7000", CStr(fila("FACTORVENTA")))
        Assert.Equal("      6900", CStr(fila("FACTORCOBRO")))
    End Sub

    <Fact>
    Public Sub EliminarBorraElDiaYSinFechaDevuelveFalse()
        cotizacion.Insertar("15/12/2026", 1, 1, 12, 6850, 6800)
        Assert.True(cotizacion.Eliminar("15/12/2026", 1, 12))
        Assert.False(cotizacion.ExisteCotizacionDeHoy("15/12/2026", 1, 12))
        ' With no date, Eliminar returns False rather than throwing.
        Assert.False(cotizacion.Eliminar(Nothing, 1, 12))
    End Sub

    <Fact>
    Public Sub CargarCotizacionDaLaMasNuevaPrimero()
        cotizacion.Insertar("20/11/2026", 1, 1, 13, 6850, 6800)
        ' As text, "20/11/2026" would sort above "02/01/2027" in descending order; expecting 2027
        ' first shows the rows are ordered by date.
        cotizacion.Insertar("02/01/2027", 1, 1, 13, 6900, 6850)
        Dim filas As DataRowCollection = cotizacion.CargarCotizacion(13, 1, 2).Tables(0).Rows
        Assert.Equal("02/01/2027", CStr(filas(0)("FECHAMOVIMIENTO")))
        Assert.Equal("20/11/2026", CStr(filas(1)("FECHAMOVIMIENTO")))
        Assert.Equal("   6850.00", CStr(filas(1)("FACTORVENTA")))
    End Sub

    <Fact>
    Public Sub DsRecuperarRegistroDaLosParametrosDeLaEmpresa()
        Assert.Equal(2, CInt(cotizacion.DsRecuperarRegistro(1).Tables(0).Rows(0)("CANDECIMALES")))
        Assert.Equal(0, cotizacion.DsRecuperarRegistro(99).Tables(0).Rows.Count)
    End Sub
End Class
