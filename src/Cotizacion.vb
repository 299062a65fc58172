' Reads and writes exchange-rate rows in the COTIZACION table, keyed by company, currency and
' movement date, and also reads a company's CONPARAMETRO rows. Each method opens a connection
' through the shared ser object and closes it with ser.Cerrar in a Finally block, so no connection
' outlives a call. The command, adapter, reader, SQL text and connection live in instance fields
' that every call overwrites, so one instance should serve one call at a time. Numeric keys and
' factors are written into the SQL text, while the movement date always travels as the @fecha
' parameter.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Funcion
Imports BD
Imports System.Globalization

Public Class Cotizacion

    Dim ser As New ABD
    Dim max As New Funcion.Funcion

    Dim sql As String
    Dim cmd As SqlCommand
    Dim ds As DataSet
    Dim dr As sqldatareader
    Dim da As SqlDataAdapter
    Dim cnn As sqlconnection
    Dim strFecha As String
    ''' <summary>
    ''' The second argument True lets user overrides of the machine's es-PY settings shape the date
    ''' text that Insertar and Modificar build and parse for the recording timestamp.
    ''' </summary>
    Dim formato As New CultureInfo("es-PY", True)

    Dim fecha As Date

    Dim fechaGrabacion As Date
    Public Function Insertar(ByVal fecha_movimiento As String, ByVal codigo_moneda As Integer, _
                             ByVal codigo_usuario As Integer, _
                             ByVal codigo_empresa As Integer, ByVal factor_venta As Long, _
                             ByVal factor_cobro As Long) As Boolean
        ' Returns True only after the insert runs; with no Catch, a database error reaches the
        ' caller once the Finally has closed the connection.
        cnn = ser.Abrir
        ' Now becomes es-PY text and is read back as es-PY, whatever the current culture. The
        ' server must then read strFecha, sent as a quoted day-first literal, as a date.
        fechaGrabacion = Date.Parse(Now.ToString(formato), formato)
        strFecha = fechaGrabacion.ToString(formato)
        Try
            sql = ""
            sql = "INSERT INTO COTIZACION(FECHAMOVIMIENTO, CODMONEDA, CODUSUARIO, CODEMPRESA, FACTORVENTA, FACTORCOBRO, FECGRA) " & _
            "VALUES (@fecha, " & _
                        codigo_moneda & ", " & _
                        codigo_usuario & "," & _
                        codigo_empresa & ", " & _
                        factor_venta & ", " & _
                        factor_cobro & ", '" & strFecha & "' )"
            cmd = New SqlCommand(sql, cnn)
            ' A Nothing movement date is sent as an empty string instead of failing here.
            cmd.Parameters.AddWithValue("@fecha", If(fecha_movimiento, ""))
            cmd.ExecuteNonQuery()
        Finally
            ser.Cerrar(cnn)
        End Try
        Return True
    End Function
    Public Function ExisteCotizacionDeHoy(ByVal fecha_movimiento As String, ByVal codigo_moneda As Integer, _
                                          ByVal codigo_empresa As Integer) As Boolean
        ' Replaces the shared ser object before opening, while the other methods reuse the
        ' existing one.
        ser = New ABD
        cnn = ser.Abrir

        sql = ""
        ' The CASE yields exactly one row whose Existe column is the text 'True' or 'False'; for
        ' example two matching rows give count 2, hence 'True'. Both subqueries read the same
        ' @fecha parameter.
        sql = "select case when (SELECT count(*) as cantidad FROM cotizacion where codempresa = " & codigo_empresa & _
              " and fechamovimiento = @fecha and codmoneda = " & codigo_moneda & ") <= 0  " & _
              "then 'False' " & _
              "when (SELECT count(*) as cantidad FROM cotizacion where codempresa = " & codigo_empresa & _
              " and fechamovimiento = @fecha and codmoneda = " & codigo_moneda & ") > 0  " & _
              "then 'True' end as Existe "
        Try
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@fecha", If(fecha_movimiento, ""))
            dr = cmd.ExecuteReader
            ' If the read or the comparison throws, the empty Catch swallows it and the function
            ' ends without a Return, so it yields False.
            Try
                dr.Read()
                If dr.Item("Existe") = "True" Then
                    Return True
                Else
                    Return False
                End If
            Catch
            Finally
                dr.Close()
            End Try
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function

    Public Function Eliminar(ByVal fecha_movimiento As String, ByVal codigo_moneda As Integer, _
                             ByVal codigo_empresa As Integer) As Boolean
        cnn = ser.Abrir
        sql = ""
        Try
            sql = "DELETE FROM COTIZACION " & _
                  "WHERE FECHAMOVIMIENTO = @fecha AND CODMONEDA = " & codigo_moneda & _
                  " AND CODEMPRESA = " & codigo_empresa & ""
            cmd = New SqlCommand(sql, cnn)
            ' Trim runs inside the Try, so a Nothing date raises an error that the Catch turns
            ' into a False result instead of an exception.
            cmd.Parameters.AddWithValue("@fecha", fecha_movimiento.Trim)
            cmd.ExecuteNonQuery()
        Catch
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try
        ' Deleting zero matching rows still returns True, because the row count from
        ' ExecuteNonQuery is not checked.
        Return True
    End Function

    Public Function Modificar(ByVal fecha_movimiento As String, ByVal codigo_moneda As Integer, _
                             ByVal codigo_usuario As Integer, _
                             ByVal codigo_empresa As Integer, ByVal factor_venta As Long, _
                             ByVal factor_cobro As Long) As Boolean
        cnn = ser.Abrir
        ' Refreshes FECGRA with the current time in the same es-PY text form that Insertar stores.
        fechaGrabacion = Date.Parse(Now.ToString(formato), formato)
        strFecha = fechaGrabacion.ToString(formato)

        Try
            sql = ""
            sql = "UPDATE COTIZACION " & _
                "SET FACTORVENTA          = " & factor_venta & _
                " , FACTORCOBRO          = " & factor_cobro & _
                " , FECGRA               = '" & strFecha & _
                "'                 WHERE CODEMPRESA     = " & codigo_empresa & _
                " AND FECHAMOVIMIENTO = @fecha" & _
                " AND CODMONEDA =  " & codigo_moneda & ""

            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@fecha", If(fecha_movimiento, ""))
            cmd.ExecuteNonQuery()
        Catch
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try
        ' As with Eliminar, an update that matches no row still returns True; only an exception
        ' gives False.
        Return True
    End Function
    Public Function CargarCotizacion(ByVal codigo_empresa As Integer, ByVal codigo_moneda As Integer, ByVal canDecimales As Integer) As DataSet
        cnn = ser.Abrir
        sql = ""
        ' Style 103 gives day/month/year text, and STR pads each factor to 10 characters with
        ' canDecimales decimals, so 6500 with 2 becomes '   6500.00'. Rows come latest movement
        ' date first.
        sql = "SELECT CONVERT(VARCHAR(10), FECHAMOVIMIENTO, 103) AS FECHAMOVIMIENTO, " & _
              "STR(FACTORVENTA, 10, " & canDecimales & ")AS FACTORVENTA , " & _
              "STR(FACTORCOBRO, 10, " & canDecimales & ") AS FACTORCOBRO " & _
              "FROM COTIZACION WHERE CODEMPRESA = " & codigo_empresa & _
              " AND CODMONEDA = " & codigo_moneda & _
              " ORDER BY CAST(FECHAMOVIMIENTO AS DATETIME) DESC"
        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        Try
            da.Fill(ds)
        Finally
            ser.Cerrar(cnn)
        End Try
        ' The DataSet is returned even when empty; a failing Fill propagates after the connection
        ' is closed.
        Return ds
    End Function
    Public Function DsRecuperarRegistro(ByVal codigo_de_empresa As Long) As DataSet
        cnn = ser.Abrir
        ' Loads every column of the company's CONPARAMETRO rows into a fresh DataSet.
        da = New SqlDataAdapter("SELECT * FROM CONPARAMETRO WHERE CODEMPRESA = " & codigo_de_empresa & "", cnn)
        ds = New DataSet
        Try
            da.Fill(ds)
        Finally
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function
End Class
