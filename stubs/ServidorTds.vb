' Stand-in for SQL Server, for runs and tests where none can be had: a small TDS listener on 127.0.0.1 that
' answers what System.Data.SqlClient sends here (PRELOGIN, LOGIN7, SQL batch, RPC to sp_executesql with
' NVARCHAR parameters) and hands every statement to SQLite, which does the real work. No TLS, no login check.
' Usage: SqlServerStandIn.exe FILE.db PORT
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.Encoding
Imports Mono.Data.Sqlite

''' <summary>
''' Serves each client on its own background thread with its own SQLite connection, answering one
''' message at a time. Unlike SQL Server, which answers attention and transaction-manager messages,
''' any message type other than those handled here gets no reply at all.
''' </summary>
Public Class ServidorTds
    Private ReadOnly escucha As TcpListener
    Private ReadOnly archivo As String

    Public Sub New(ByVal archivoSqlite As String, ByVal puerto As Integer)
        archivo = archivoSqlite
        escucha = New TcpListener(IPAddress.Loopback, puerto)
    End Sub

    Shared Sub Main(ByVal args() As String)
        Call New ServidorTds(args(0), CInt(args(1))).Iniciar()
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Sub Iniciar()
        escucha.Start()
        Dim hilo As New Threading.Thread(AddressOf Aceptar)
        hilo.IsBackground = True
        hilo.Start()
    End Sub

    Private Sub Aceptar()
        Do
            Dim cliente As TcpClient = escucha.AcceptTcpClient()
            Dim hilo As New Threading.Thread(Sub() Atender(cliente))
            hilo.IsBackground = True
            hilo.Start()
        Loop
    End Sub

    Private Sub Atender(ByVal cliente As TcpClient)
        Using conexion As TcpClient = cliente, db As New SqliteConnection("Data Source=" & archivo)
            db.Open()
            Dim red As NetworkStream = cliente.GetStream()
            Dim tipo As Byte
            Dim pedido As Byte() = LeerMensaje(red, tipo)
            Do Until pedido Is Nothing
                Select Case tipo
                    Case &H12 ' PRELOGIN: version 15.0.2000, encryption not supported
                        Enviar(red, New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, &HF, 0, 7, &HD0, 0, 0, 2})
                    Case &H10 ' LOGIN7: collation, LOGINACK, DONE
                        Dim r As New MemoryStream, w As New BinaryWriter(r)
                        w.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0})
                        w.Write(CByte(&HAD)) : w.Write(CShort(1 + 4 + 1 + 2 * 4 + 4))
                        w.Write(New Byte() {1, &H74, 0, 0, 4}) : EscribirB(w, "TDS0") : w.Write(New Byte() {&HF, 0, 7, &HD0})
                        EscribirDone(w, 0, 0)
                        Enviar(red, r.ToArray())
                    Case &H1 ' SQL batch: ALL_HEADERS, then the statement
                        Dim inicio As Integer = BitConverter.ToInt32(pedido, 0)
                        Enviar(red, Ejecutar(db, Unicode.GetString(pedido, inicio, pedido.Length - inicio), New SqliteCommand()))
                    Case &H3 ' RPC to sp_executesql: statement, definitions, then one parameter a value
                        Dim lector As New BinaryReader(New MemoryStream(pedido))
                        lector.ReadBytes(BitConverter.ToInt32(pedido, 0) + 6)
                        Dim cmd As New SqliteCommand(), nombre As String = "", sql As String = LeerParametro(lector, nombre)
                        LeerParametro(lector, nombre)
                        Do While lector.BaseStream.Position < pedido.Length
                            Dim valor As String = LeerParametro(lector, nombre)
                            cmd.Parameters.AddWithValue(nombre, If(valor, CObj(DBNull.Value)))
                        Loop
                        Enviar(red, Ejecutar(db, sql, cmd))
                End Select
                pedido = LeerMensaje(red, tipo)
            Loop
        End Using
    End Sub

    ' One message, over as many packets as it takes; Nothing when the client has gone.
    Private Function LeerMensaje(ByVal red As Stream, ByRef tipo As Byte) As Byte()
        Dim mensaje As New MemoryStream
        Dim cabecera(7) As Byte
        Do
            If Not LeerTodo(red, cabecera) Then Return Nothing
            tipo = cabecera(0)
            Dim datos((cabecera(2) * 256 + cabecera(3)) - 9) As Byte
            If Not LeerTodo(red, datos) Then Return Nothing
            mensaje.Write(datos, 0, datos.Length)
        Loop Until (cabecera(1) And 1) = 1
        Return mensaje.ToArray()
    End Function

    Private Function LeerTodo(ByVal red As Stream, ByVal buffer As Byte()) As Boolean
        Dim leidos As Integer = 0
        Do While leidos < buffer.Length
            Dim n As Integer
            Try
                n = red.Read(buffer, leidos, buffer.Length - leidos)
            Catch ex As IOException
                n = 0
            End Try
            If n = 0 Then Return False
            leidos += n
        Loop
        Return True
    End Function

    ' The reply as packets of type 0x04 no larger than 4096 bytes, the last one with status 0x01.
    Private Sub Enviar(ByVal red As Stream, ByVal datos As Byte())
        Dim pos As Integer = 0
        Do
            Dim n As Integer = Math.Min(4088, datos.Length - pos)
            Dim total As Integer = n + 8
            red.Write(New Byte() {4, CByte(If(pos + n = datos.Length, 1, 0)), CByte(total \ 256), CByte(total Mod 256), 0, 0, 1, 0}, 0, 8)
            red.Write(datos, pos, n)
            pos += n
        Loop While pos < datos.Length
    End Sub

    Private Function LeerParametro(ByVal lector As BinaryReader, ByRef nombre As String) As String
        nombre = Unicode.GetString(lector.ReadBytes(lector.ReadByte() * 2))
        ' Every RPC parameter is read as NVARCHAR with a two-byte length. SQL Server also accepts
        ' other parameter types and PLP-encoded values, which this stub does not handle.
        lector.ReadBytes(1 + 1 + 2 + 5) ' status, NVARCHAR, max length, collation
        Dim largo As UShort = lector.ReadUInt16()
        If largo = &HFFFF Then Return Nothing
        Return Unicode.GetString(lector.ReadBytes(largo))
    End Function

    ' Runs one statement on SQLite: its rows as COLMETADATA and ROW tokens, or an ERROR token, then DONE.
    Private Function Ejecutar(ByVal db As SqliteConnection, ByVal sql As String, ByVal cmd As SqliteCommand) As Byte()
        Dim r As New MemoryStream, w As New BinaryWriter(r)
        cmd.Connection = db
        cmd.CommandText = sql
        Try
            Using lector As SqliteDataReader = cmd.ExecuteReader()
                Dim filas As Long = 0
                If lector.FieldCount > 0 Then
                    Dim tipos(lector.FieldCount - 1) As Byte
                    w.Write(CByte(&H81)) : w.Write(CShort(lector.FieldCount))
                    For i As Integer = 0 To lector.FieldCount - 1
                        Select Case Type.GetTypeCode(lector.GetFieldType(i))
                            ' SQL Server reports bit, tinyint, smallint and int columns with their
                            ' own types. Here every integer or boolean column comes back as an
                            ' 8-byte nullable integer, every floating or decimal column as an
                            ' 8-byte float, and everything else as Unicode text.
                            Case TypeCode.Boolean, TypeCode.Byte, TypeCode.Int16, TypeCode.Int32, TypeCode.Int64 : tipos(i) = &H26
                            Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal : tipos(i) = &H6D
                            Case Else : tipos(i) = &HE7
                        End Select
                        w.Write(New Byte() {0, 0, 0, 0, 1, 0, tipos(i)})
                        If tipos(i) = &HE7 Then w.Write(New Byte() {&H40, &H1F, 9, 4, &HD0, 0, &H34}) Else w.Write(CByte(8))
                        EscribirB(w, lector.GetName(i))
                    Next
                    Do While lector.Read()
                        w.Write(CByte(&HD1))
                        For i As Integer = 0 To tipos.Length - 1
                            Dim valor As Object = lector.GetValue(i)
                            If valor Is DBNull.Value Then
                                If tipos(i) = &HE7 Then w.Write(UShort.MaxValue) Else w.Write(CByte(0))
                            ElseIf tipos(i) = &H26 Then
                                w.Write(CByte(8)) : w.Write(System.Convert.ToInt64(valor))
                            ElseIf tipos(i) = &H6D Then
                                w.Write(CByte(8)) : w.Write(System.Convert.ToDouble(valor))
                            Else
                                Dim texto As Byte() = Unicode.GetBytes(System.Convert.ToString(valor, Globalization.CultureInfo.InvariantCulture))
                                w.Write(CUShort(texto.Length)) : w.Write(texto)
                            End If
                        Next
                        filas += 1
                    Loop
                Else
                    filas = lector.RecordsAffected
                End If
                EscribirDone(w, &H10, filas)
            End Using
        Catch ex As Exception
            Dim mensaje As Byte() = Unicode.GetBytes(ex.Message)
            ' Unlike SQL Server, which sends the real error number and severity, every failure
            ' here is reported as error 50000, severity 16, carrying the exception's message.
            w.Write(CByte(&HAA)) : w.Write(CShort(4 + 1 + 1 + 2 + mensaje.Length + 1 + 1 + 4))
            w.Write(50000) : w.Write(New Byte() {1, 16}) : w.Write(CShort(mensaje.Length \ 2)) : w.Write(mensaje)
            w.Write(New Byte() {0, 0}) : w.Write(0)
            EscribirDone(w, 2, 0)
        End Try
        Return r.ToArray()
    End Function

    Private Sub EscribirB(ByVal w As BinaryWriter, ByVal texto As String)
        w.Write(CByte(texto.Length)) : w.Write(Unicode.GetBytes(texto))
    End Sub

    Private Sub EscribirDone(ByVal w As BinaryWriter, ByVal estado As Short, ByVal filas As Long)
        w.Write(CByte(&HFD)) : w.Write(estado) : w.Write(CShort(0)) : w.Write(filas)
    End Sub
End Class
