' Stand-in for Microsoft SQL Server, for running and testing sentCotizacion: it answers SqlClient in
' SQL Server's wire protocol (TDS) and runs Cotizacion's T-SQL on an in-memory SQLite database.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.Encoding
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Globalization
Imports Microsoft.Data.Sqlite

Public Class Servidor

    Shared base As SqliteConnection

    Public Shared Sub Main(ByVal args() As String)
        Iniciar(CInt(args(0)), args(1))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public Shared Sub Iniciar(ByVal puerto As Integer, ByVal esquema As String)
        base = New SqliteConnection("Data Source=:memory:")
        base.Open()
        ' The database lives only in memory, rebuilt from the schema file at each start, so its
        ' rows are lost when the process ends, unlike SQL Server.
        Call New SqliteCommand(File.ReadAllText(esquema), base).ExecuteNonQuery()
        Dim oyente As New TcpListener(IPAddress.Loopback, puerto)
        oyente.Start()
        Task.Factory.StartNew(AddressOf Aceptar, oyente, TaskCreationOptions.LongRunning)
    End Sub

    ' Each connection is served on its own thread.
    Shared Sub Aceptar(ByVal oyente As Object)
        Do
            Task.Factory.StartNew(AddressOf Atender, oyente.AcceptTcpClient().GetStream(), TaskCreationOptions.LongRunning)
        Loop
    End Sub

    Shared Sub Atender(ByVal red As Object)
        Try
            Do
                Dim tipo As Integer
                Dim datos() As Byte = Leer(red, tipo)
                Dim r As New MemoryStream, w As New BinaryWriter(r)
                If tipo = &H12 Then
                    ' Pre-login: version 16, encryption not supported.
                    w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2})
                ElseIf tipo = &H10 Then
                    ' Login: LOGINACK, the collation ENVCHANGE and DONE.
                    w.Write(New Byte() {&HAD, 10, 0, 1, &H74, 0, 0, 4, 0, 16, 0, 0, 0, _
                                        &HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0})
                    ' The login is acknowledged whatever user and password it carries, where SQL
                    ' Server refuses a wrong one.
                    Fin(w, 0, 0)
                Else
                    ' All sessions share one SQLite connection and take turns, so statements never
                    ' overlap as they can on SQL Server.
                    SyncLock base
                        Try
                            Consulta(datos, tipo, w)
                        Catch ex As Exception
                            ' ERROR token: number, state, class 16, message, no server or procedure, line.
                            Dim m() As Byte = Unicode.GetBytes(ex.Message)
                            ' Every failure goes out as error 50000 with SQLite's message, where
                            ' SQL Server sends its own number and text for each error.
                            w.Write(CByte(&HAA)) : w.Write(CShort(m.Length + 14)) : w.Write(50000)
                            w.Write(New Byte() {1, 16}) : w.Write(CShort(ex.Message.Length)) : w.Write(m)
                            w.Write(New Byte() {0, 0, 0, 0, 0, 0})
                            Fin(w, 2, 0)
                        End Try
                    End SyncLock
                End If
                Enviar(red, r.ToArray())
            Loop
        Catch
            red.Close()
        End Try
    End Sub

    Shared Function Leer(ByVal red As Stream, ByRef tipo As Integer) As Byte()
        Dim datos As New MemoryStream
        Dim cabecera(7) As Byte
        Do
            red.ReadExactly(cabecera)
            tipo = cabecera(0)
            Dim cuerpo(cabecera(2) * 256 + cabecera(3) - 9) As Byte
            red.ReadExactly(cuerpo)
            datos.Write(cuerpo)
        Loop Until (cabecera(1) And 1) = 1
        Return datos.ToArray()
    End Function

    Shared Sub Enviar(ByVal red As Stream, ByVal datos() As Byte)
        Dim i As Integer = 0
        Do
            Dim n As Integer = Math.Min(4088, datos.Length - i)
            red.Write(New Byte() {4, If(i + n = datos.Length, 1, 0), (n + 8) \ 256, (n + 8) Mod 256, 0, 0, 1, 0})
            red.Write(datos, i, n)
            i += n
        Loop While i < datos.Length
    End Sub

    Shared Sub Consulta(ByVal datos() As Byte, ByVal tipo As Integer, ByVal w As BinaryWriter)
        Dim l As New BinaryReader(New MemoryStream(datos))
        l.ReadBytes(l.ReadInt32() - 4)
        Dim cmd As New SqliteCommand("", base)
        If tipo = 1 Then
            cmd.CommandText = Iso(Unicode.GetString(l.ReadBytes(datos.Length)))
        Else
            ' sp_executesql: the statement, its declarations, then each value under its name.
            l.ReadBytes(6)
            Dim i As Integer = 0
            Do While l.BaseStream.Position < datos.Length
                Dim nombre As String = Unicode.GetString(l.ReadBytes(l.ReadByte() * 2))
                l.ReadBytes(9)
                Dim largo As Integer = l.ReadUInt16()
                Dim valor As Object = If(largo = &HFFFF, DBNull.Value, Iso(Unicode.GetString(l.ReadBytes(largo))))
                If i = 0 Then cmd.CommandText = valor
                If i > 1 Then cmd.Parameters.AddWithValue(nombre, valor)
                i += 1
            Loop
        End If
        cmd.CommandText = Traducir(cmd.CommandText)
        Dim lector As SqliteDataReader = cmd.ExecuteReader()
        Dim n As Integer = lector.FieldCount
        Dim filas As New List(Of Object())
        Do While lector.Read()
            Dim fila(n - 1) As Object
            lector.GetValues(fila)
            filas.Add(fila)
        Loop
        ' Whole-number columns go out as INTN, the rest as NVARCHAR.
        Dim entero() As Boolean = Enumerable.Range(0, n).Select(Function(c) filas.All(Function(f) TypeOf f(c) Is Long)).ToArray()
        If n > 0 Then w.Write(CByte(&H81)) : w.Write(CShort(n))
        For c As Integer = 0 To n - 1
            w.Write(0) : w.Write(1S)
            ' A column with no rows counts as whole-number, and dates or decimals arrive as text,
            ' where SQL Server sends each column's declared type.
            w.Write(If(entero(c), New Byte() {&H26, 8}, New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34}))
            w.Write(CByte(lector.GetName(c).Length)) : w.Write(Unicode.GetBytes(lector.GetName(c)))
        Next
        For Each fila As Object() In filas
            w.Write(CByte(&HD1))
            For c As Integer = 0 To n - 1
                If entero(c) Then
                    w.Write(CByte(8)) : w.Write(CLng(fila(c)))
                ElseIf IsDBNull(fila(c)) Then
                    w.Write(&HFFFFUS)
                Else
                    Dim b() As Byte = Unicode.GetBytes(CStr(fila(c)))
                    w.Write(CUShort(b.Length)) : w.Write(b)
                End If
            Next
        Next
        Fin(w, &H10, If(n = 0, lector.RecordsAffected, filas.Count))
        lector.Close()
    End Sub

    Shared Function Traducir(ByVal sql As String) As String
        sql = Regex.Replace(sql, "CONVERT\(VARCHAR\(\d+\), *(\w+), *103\)", "strftime('%d/%m/%Y', $1)")
        sql = Regex.Replace(sql, "\bSTR\((\w+), *(\d+), *(\d+)\)", "printf('%$2.$3f', $1)")
        sql = Regex.Replace(sql, "CAST\((\w+) AS DATETIME\)", "datetime($1)")
        Return sql
    End Function

    ' Day-first date text, with or without its time, becomes ISO text, which SQLite compares and sorts.
    Shared Function Iso(ByVal texto As String) As String
        Return Regex.Replace(texto, "\d{1,2}/\d{1,2}/\d{4}( [\d:]+)?", Function(m) Date.Parse(m.Value, New CultureInfo("es-PY")).ToString("yyyy-MM-dd HH:mm:ss"))
    End Function

    Shared Sub Fin(ByVal w As BinaryWriter, ByVal estado As Short, ByVal filas As Long)
        w.Write(CByte(&HFD)) : w.Write(estado) : w.Write(0S) : w.Write(filas)
    End Sub
End Class
