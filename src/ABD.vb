Imports System.Data.SqlClient

Namespace Global.BD

    Public Class ABD

        ''' <summary>
        ''' Reads the connection string from the environment on every call and returns the
        ''' connection already open; the caller closes it with Cerrar.
        ''' </summary>
        Public Function Abrir() As SqlConnection
            Dim cnn As New SqlConnection(Environment.GetEnvironmentVariable("SENTCOTIZACION_CONEXION"))
            cnn.Open()
            Return cnn
        End Function

        Public Sub Cerrar(ByVal cnn As SqlConnection)
            cnn.Close()
        End Sub
    End Class
End Namespace
