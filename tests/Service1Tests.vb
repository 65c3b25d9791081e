Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports Mono.Data.Sqlite
Imports Xunit

' Drives Service1 as mono-service does (OnStart, the timer's tick, OnPause/OnContinue, OnStop/OnShutdown).
' Its settings come from this folder's EnvioVirlocServicio.exe.config: the stand-in's port and a local UDP port.
Public Class Service1Tests
    ''' <summary>
    ''' Each test deletes the shared log, builds a fresh Service1 and calls its non-public lifecycle
    ''' and timer methods by reflection. It reads the private timer field to see whether the service
    ''' is ticking, and then reads the log file. The tick test seeds an SQLite file from schema.sql
    ''' and binds UDP receivers before any tick. It then checks the packets received and the starcom
    ''' flags left in the table.
    ''' </summary>
    Const Log As String = "C:\EnvioVirloc\log.txt"

    ' Runs the program's Sub Main in this domain, as mono-service does. Outside mono-service ServiceBase.Run only
    ' says so and returns, but Mono then reads the settings, as in a service, from the .exe.config beside it.
    Shared Sub New()
        AppDomain.CurrentDomain.ExecuteAssembly(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "EnvioVirlocServicio.exe"))
    End Sub

    Private Shared Function Nuevo() As Service1
        ' File.Delete does not throw when the file is absent, so this works on a first run.
        ' Starting from an empty log lets the tests index lines and count them.
        IO.File.Delete(Log)
        Return New Service1()
    End Function

    Private Shared Sub Llamar(ByVal s As Service1, ByVal metodo As String, ParamArray ByVal args() As Object)
        ' Only non-public instance methods are searched, so a renamed or missing method makes
        ' GetMethod return Nothing and Invoke fail at run time. The args must match the method's
        ' parameter list.
        GetType(Service1).GetMethod(metodo, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(s, args)
    End Sub

    Private Shared Function Reloj(ByVal s As Service1) As Timers.Timer
        Return CType(GetType(Service1).GetField("_reloj", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(s), Timers.Timer)
    End Function

    <Fact>
    Public Sub OnStart_LogueaInicioYArrancaElReloj()
        Dim s As Service1 = Nuevo()
        Llamar(s, "OnStart", New Object() {New String() {}})
        Assert.True(Reloj(s).Enabled)
        Assert.Equal(20000.0, Reloj(s).Interval)
        Llamar(s, "OnStop")
        ' The first line is read after OnStop, when the log also holds the closing line.
        Assert.EndsWith(vbTab & "Inicio", IO.File.ReadAllLines(Log)(0))
    End Sub

    <Fact>
    Public Sub OnStop_DetieneElRelojYCierraElLogConFin()
        Dim s As Service1 = Nuevo()
        Llamar(s, "OnStart", New Object() {Nothing})
        ' The timer is captured before OnStop, so the assertion checks the same object the service
        ' was running.
        Dim reloj1 As Timers.Timer = Reloj(s)
        Llamar(s, "OnStop")
        Assert.False(reloj1.Enabled)
        Dim lineas As String() = IO.File.ReadAllLines(Log)
        ' Exactly two lines means OnStart and OnStop log nothing besides Inicio and Fin.
        Assert.Equal(2, lineas.Length)
        Assert.EndsWith(vbTab & "Fin", lineas(1))
    End Sub

    <Fact>
    Public Sub OnPause_DetieneElRelojYOnContinue_LoReanuda()
        Dim s As Service1 = Nuevo()
        Llamar(s, "OnStart", New Object() {Nothing})
        Llamar(s, "OnPause")
        Assert.False(Reloj(s).Enabled)
        Llamar(s, "OnContinue")
        Assert.True(Reloj(s).Enabled)
        Llamar(s, "OnStop")
    End Sub

    <Fact>
    Public Sub OnShutdown_TerminaComoOnStop()
        Dim s As Service1 = Nuevo()
        Llamar(s, "OnStart", New Object() {Nothing})
        Llamar(s, "OnShutdown")
        Assert.False(Reloj(s).Enabled)
        Dim lineas As String() = IO.File.ReadAllLines(Log)
        Assert.EndsWith(vbTab & "Fin", lineas(lineas.Length - 1))
    End Sub

    ' The first tick finds no database and logs the error; the next, with the stand-in up, sends and marks.
    <Fact>
    Public Sub Tick_SinBaseLogueaErrorYLuegoEnviaCadaFilaASuDestino()
        Dim archivo As String = IO.Path.GetTempFileName()
        Using db As New SqliteConnection("Data Source=" & archivo)
            db.Open()
            Dim cmd As New SqliteCommand(IO.File.ReadAllText("schema.sql") & ";insert into tbl_cell_report_rgp (id, num, lat, long, handler, starcom, type, ip, port) values " &
                "(1, '12', -34.6037, -58.3816, 1, 0, '01', '127.0.0.1', 14101), (2, '7', -31.4, -64.18, 1, 0, '02', '127.0.0.1', 14102), " &
                "(3, '5', -31.4, -64.18, 1, 0, '03', 'None', 0), (4, '8', -31.4, -64.18, 1, 0, '04', '0', 0), (5, '9', 0, -64.18, 1, 0, '05', '127.0.0.1', 14101), " &
                "(6, '9', -31.4, 0, 1, 0, '06', '127.0.0.1', 14101), (7, '9', -31.4, -64.18, 2, 0, '07', '127.0.0.1', 14101), (8, '9', -31.4, -64.18, 1, 1, '08', '127.0.0.1', 14101)", db)
            cmd.ExecuteNonQuery()
        End Using
        ' Binding before the ticks queues any datagram sent during them for the Receive calls
        ' below.
        Dim receptores As UdpClient() = {New UdpClient(New IPEndPoint(IPAddress.Loopback, 14101)), New UdpClient(New IPEndPoint(IPAddress.Loopback, 14102)), New UdpClient(New IPEndPoint(IPAddress.Loopback, 14097))}
        ' A machine whose short date is month/day/year: the packet still carries day, month and year.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        Dim s As Service1 = Nuevo()
        Llamar(s, "OnStart", New Object() {Nothing})
        Llamar(s, "reloj_Elapsed", Nothing, Nothing)
        Call New SqlServerStandIn.ServidorTds(archivo, 14331).Iniciar()
        Llamar(s, "reloj_Elapsed", Nothing, Nothing)
        Llamar(s, "OnStop")

        ' The coordinates appear as sign plus digits scaled by 100000: latitude -34.6037 gives
        ' -3460370 and longitude -58.3816 gives -05838160. Num '12' gives ID=0012.
        Dim esperados As String() = {"-3460370-05838160000000000000100;ID=0012;", "-3140000-06418000000000000000200;ID=0007;", "-3140000-06418000000000000000300;ID=0005;"}
        For i As Integer = 0 To 2
            ' With a 5-second timeout, a packet that never arrives makes Receive throw instead of
            ' hanging the test.
            receptores(i).Client.ReceiveTimeout = 5000
            Dim paquete As String = Text.Encoding.ASCII.GetString(receptores(i).Receive(Nothing))
            Assert.Matches("^>RGP\d{12}" & esperados(i) & "#0203;\*[0-9A-F]{2}<$", paquete)
            ' The 12-digit ddMMyyHHmmss time must lie 0 to 30 seconds before local time plus three
            ' hours.
            Assert.InRange((Now.AddHours(3) - Date.ParseExact(paquete.Substring(4, 12), "ddMMyyHHmmss", Nothing)).TotalSeconds, 0, 30)
            Dim suma As Integer = 0
            ' The checksum is the XOR of every character before '*'. The last four characters are
            ' '*', two hex digits and '<'.
            For Each c As Char In paquete.Substring(0, paquete.Length - 4)
                suma = suma Xor AscW(c)
            Next
            Assert.Equal(suma.ToString("X2"), paquete.Substring(paquete.Length - 3, 2))
            ' Nothing left waiting means each destination got exactly one packet.
            Assert.Equal(0, receptores(i).Available)
            receptores(i).Close()
        Next
        Using db As New SqliteConnection("Data Source=" & archivo)
            db.Open()
            ' Rows 1 to 4 end marked. Rows 5 and 6 have a zero latitude or longitude, row 7 has
            ' handler 2, and row 8 was already 1; the first three stay 0 and row 8 stays 1.
            Assert.Equal("1,1,1,1,0,0,0,1", String.Join(",", From f In New SqliteCommand("select starcom from tbl_cell_report_rgp order by id", db).ExecuteReader().Cast(Of IDataRecord)() Select v = f(0).ToString()))
        End Using
        Dim lineas As String() = IO.File.ReadAllLines(Log)
        Assert.Contains(lineas, Function(l) l.Contains(vbTab & "Error en enviarDatos..."))
        ' Num '8' is row 4, with ip '0'. It is marked, yet none of the three receivers got a
        ' packet for it.
        Assert.Contains(lineas, Function(l) l.EndsWith(vbTab & "--- Equipo: 8 -"))
        Assert.EndsWith(vbTab & "Fin", lineas(lineas.Length - 1))
    End Sub
End Class
