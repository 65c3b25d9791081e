' Runs as a Windows service that, every 20 seconds, reads pending position rows from a SQL Server
' table, turns each row into an ASCII text packet and sends it over UDP, then flags the row as
' sent. The timer's Elapsed handler drives enviarDatos, which calls armarPaquete for each row.
' armarPaquete fills the shared Fecha and Hora fields through armarFecha and armarHora before
' reading them, then appends the coordinate, body and checksum pieces. A single StreamWriter is
' both the log target and the lock that keeps a tick and OnStop from overlapping, and every tick
' reuses one connection and one UDP client.
Imports System.Data.SqlClient
Imports System.Net.Sockets
Imports System.Text.Encoding
Imports System.Threading

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class Service1
    Inherits System.ServiceProcess.ServiceBase

#Region " Component Designer generated code "

    Public Sub New()
        MyBase.New()

        ' This call is required by the Component Designer.
        InitializeComponent()
        ' These flags make the service control manager deliver pause, continue and shutdown
        ' requests to OnPause, OnContinue and OnShutdown.
        CanPauseAndContinue = True
        CanShutdown = True
        CanStop = True
        ' Add any initialization after the InitializeComponent() call

    End Sub

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' The main entry point for the process
    <System.Diagnostics.DebuggerNonUserCode()> _
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one user Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1}

        ' Blocks while the service control manager runs the listed services, returning once they
        ' have all stopped.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        '
        'Service1
        '
        Me.ServiceName = "Service1"

    End Sub

#End Region
    ''' <summary>
    ''' Opened in append mode when the instance is built, so entries from earlier runs are kept; it
    ''' is the log target and also the lock shared by ticks and OnStop.
    ''' </summary>
    Dim sw As IO.StreamWriter = System.IO.File.AppendText("C:\EnvioVirloc\log.txt")

    Private WithEvents reloj As System.Timers.Timer

    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Routes Trace output into the same log file that loguear writes to.
        System.Diagnostics.Trace.Listeners.Add(New System.Diagnostics.TextWriterTraceListener(sw))
        loguear("Inicio")
        ' The interval is in milliseconds, and Elapsed is raised on a thread-pool thread.
        reloj = New System.Timers.Timer(20000) 'cada 20 segundos
        reloj.Start()
    End Sub

    Protected Overrides Sub OnStop()
        ' Waits for a tick in progress, which still uses the timer and the writer.
        SyncLock sw
            reloj.Stop()
            reloj.Dispose()
            loguear("Fin")
            sw.Close()
            sw.Dispose()
        End SyncLock
    End Sub

    Protected Overrides Sub OnPause()
        reloj.Stop()
    End Sub

    Protected Overrides Sub OnContinue()
        reloj.Start()
    End Sub

    Protected Overrides Sub OnShutdown()
        ' A system shutdown gets the same cleanup as a stop.
        OnStop()
    End Sub

    Private Sub reloj_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles reloj.Elapsed
        SyncLock sw
            ' A tick that waited for OnStop finds the writer closed and does nothing.
            If sw.BaseStream Is Nothing Then Exit Sub
            ' Stopping the timer while rows are processed keeps a slow database or network pass
            ' from starting another tick; restarting it afterwards begins a fresh 20-second wait.
            reloj.Stop()
            loguear("-Reloj")
            enviarDatos()
            loguear("-Fin Reloj")
            reloj.Start()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Fecha and Hora hold six-digit strings written by armarFecha and armarHora and read right
    ''' afterwards by armarPaquete, so they are only meaningful in that call order.
    ''' </summary>
    Dim fechaActual As String
    Dim horaActual As String
    Dim bytCommand(-1) As Byte
    Dim paquete(-1) As Byte
    Dim udpClient As New UdpClient()
    Dim conStr As String = My.Settings.conStr
    Dim oCon As New SqlConnection(conStr)

    Public Property Hora() As String
        Get
            Return horaActual
        End Get
        Set(ByVal Value As String)
            horaActual = Value
        End Set
    End Property

    Public Property Fecha() As String
        Get
            Return fechaActual
        End Get
        Set(ByVal Value As String)
            fechaActual = Value
        End Set
    End Property

    Private Function traducirLatitud(ByVal lat As Double) As String
        ' Drops the decimal separator of either culture and keeps any leading minus, then pads
        ' with zeros and cuts to 8 characters: -34.6037 becomes -346037, padded to -3460370.
        Dim latitud As String = lat.ToString.Replace(".", "").Replace(",", "")
        While latitud.Length < 8
            latitud += "0"
        End While
        latitud = Mid(latitud, 1, 8)
        Return latitud
    End Function

    Private Function traducirLongitud(ByVal lon As Double) As String
        ' Any sign is stripped and replaced by a fixed -0 prefix, then the digits are padded or
        ' cut to 9 characters: -58.3816 becomes -0583816, padded to -05838160.
        Dim longitud As String = "-0"
        longitud += lon.ToString.Replace("-", "").Replace(".", "").Replace(",", "")
        While longitud.Length < 9
            longitud += "0"
        End While
        longitud = Mid(longitud, 1, 9)
        Return longitud
    End Function

    Private Function crc(ByVal paq As String) As String
        ' XOR of every character code, written as uppercase hex of at least two digits: "AB" gives
        ' 41 xor 42 = 03.
        Dim vcrc As Integer = 0
        For Each c As Char In paq
            vcrc = vcrc Xor Asc(c)
        Next
        Return vcrc.ToString("X2")
    End Function

    Private Sub armarFecha(Optional ByVal pFecha As String = "")
        'fecha
        If pFecha = "" Then
            Dim sFecha As String = Now.Date.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
            ' Takes positions 0-1, 3-4 and 8-9 of the date written as dd/MM/yyyy, whatever the
            ' machine's short date, so it yields six digits.
            Fecha = sFecha.Substring(0, 2) + sFecha.Substring(3, 2) + sFecha.Substring(8, 2)
        Else
            Fecha = pFecha.Substring(0, 2) + pFecha.Substring(3, 2) + pFecha.Substring(8, 2)
        End If
    End Sub

    Private Sub armarHora()
        Dim tmp As String
        ' The hour is shifted three hours ahead. When that passes midnight the hour is 0 to 2, so
        ' the leading 0 keeps two digits, and the date moves to the next day: 22:05:07 gives 01,
        ' then 010507.
        If (Now.TimeOfDay.Hours + 3) >= 24 Then
            tmp = "0" & Now.AddHours(3).Hour
            ' This overwrites the Fecha that armarPaquete has just set, so armarFecha must run
            ' before armarHora.
            armarFecha(Now.Date.AddDays(1).ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture))
        Else
            tmp = Now.AddHours(3).Hour
        End If

        ' Minutes and seconds come from the unshifted clock and are zero-padded to two digits.
        If Now.TimeOfDay.Minutes.ToString.Length < 2 Then
            tmp += "0" + Now.TimeOfDay.Minutes.ToString
        Else
            tmp += Now.TimeOfDay.Minutes.ToString
        End If
        If Now.TimeOfDay.Seconds.ToString.Length < 2 Then
            tmp += "0" + Now.TimeOfDay.Seconds.ToString
        Else
            tmp += Now.TimeOfDay.Seconds.ToString
        End If
        ' Only the branch without rollover can give a one-digit hour, for shifted hours 3 to 9:
        ' 04:05:07 gives 70507, padded to 070507.
        If tmp.Length < 6 Then tmp = tmp.Insert(0, "0")
        Hora = tmp
    End Sub

    Private Function armarPaquete(ByVal cid As String, ByVal lat As Double, ByVal longi As Double, ByVal pEvento As String) As String

        Try
            Dim rta As String
            Dim crci As String
            Dim datagrama As String
            Dim latitud As String
            Dim longitud As String
            Dim cuerpo As String

            'fecha
            armarFecha()
            armarHora()
            ' Header >RGP followed by DDMMYY and HHMMSS.
            datagrama = ">RGP" + Fecha + Hora
            latitud = traducirLatitud(lat)
            longitud = traducirLongitud(longi)
            ' The body is eleven zeros, the event code from the type column, 00, the ID padded to
            ' four digits, and a fixed tail.
            cuerpo = "00000000000" + pEvento.Trim(" ") + "00;ID=" + armarID(cid.Trim(" ")) + ";#0203;"
            ' The checksum covers everything before the asterisk and is framed by * and <.
            crci = "*" + crc(datagrama + latitud + longitud + cuerpo) + "<"
            rta = datagrama + latitud + longitud + cuerpo + crci
            Return rta
        Catch ex As Exception
            sw.WriteLine(Now.ToString + vbTab + "armarPaquete..." + ex.Message)
            Return ""
        End Try

    End Function

    Private Function armarID(ByVal id As String) As String
        ' Left-pads with zeros to four characters, so 7 becomes 0007; longer IDs are kept as they
        ' are.
        Do While id.Length < 4
            id = "0" + id
        Loop
        Return id
    End Function

    Private Sub enviarDatos()

        loguear("--Arranco Enviar Datos")
        Dim paso As Integer = 0
        Try
            Dim sqlCmd As New SqlCommand
            ' A row is pending only if its coordinates are non-zero, starcom is 0 and handler is
            ' 1; rows are sent in id order.
            Dim sql As String = "select num,lat,long,handler,starcom,id,type,ip, port from tbl_cell_report_rgp where lat <> 0.0 and long <> 0.0 and starcom = 0 and handler = 1 order by id"
            Dim sa As New SqlDataAdapter(sql, oCon)
            Dim ds As New DataSet
            ' Fill opens and closes the connection by itself, so the explicit Open below serves
            ' only the update commands.
            sa.Fill(ds)
            sa.Dispose()

            oCon.Open()
            sqlCmd.CommandType = CommandType.Text
            sqlCmd.Connection = oCon
            For Each rr As DataRow In ds.Tables(0).Rows
                ' paso records the last step reached and is logged with any exception.
                paso = 6
                If Not rr(0).ToString Is Nothing Then
                    loguear("--- Equipo: " & rr(0).ToString & " -")
                    paso = 7
                    ' Rows whose ip is 0 or empty are not sent, but they are still flagged below,
                    ' so they are not picked up again.
                    If rr("ip").ToString <> "0" And rr("ip").ToString <> "" Then

                        Dim pkt As String = armarPaquete(rr(0).ToString, rr(1), rr(2), rr(6))
                        loguear("---" & pkt)
                        bytCommand = ASCII.GetBytes(pkt)
                        ' The literal None sends to the default address and port from the
                        ' settings; Connect fixes the remote end used by the following Send.
                        If rr("ip").ToString <> "None" Then
                            udpClient.Connect(rr("ip").ToString, rr("port").ToString)
                            udpClient.Send(bytCommand, bytCommand.Length)
                        Else
                            udpClient.Connect(My.Settings.ipDefecto, My.Settings.puertoDefecto)
                            udpClient.Send(bytCommand, bytCommand.Length)
                        End If
                    End If
                    ' Each row is flagged right after its send, so an exception stops the loop and
                    ' leaves the remaining rows pending for the next tick.
                    sql = "update tbl_cell_report_rgp set starcom = 1 where id = @id"
                    sqlCmd.CommandText = sql
                    sqlCmd.Parameters.Clear()
                    sqlCmd.Parameters.AddWithValue("@id", rr(5).ToString)
                    sqlCmd.ExecuteNonQuery()
                End If
            Next
            loguear("--Finalizo enviarDatos")
            oCon.Close()
        Catch ex As Exception
            loguear("Error en enviarDatos..." & ex.Message & vbNewLine & "Paso..." & paso.ToString)
            ' Closing after a failure lets the next tick's Open succeed.
            If oCon.State <> ConnectionState.Closed Then oCon.Close()
        End Try
    End Sub

    Private Sub loguear(ByVal pTexto As String)
        ' Each entry is the local date and time, a tab, then the text.
        sw.WriteLine(Now.ToString & vbTab & pTexto)
    End Sub
End Class
