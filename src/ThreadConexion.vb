Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports TachoDirect.clUtilidades
Imports Smartcards
Imports Smartcards.clEstructuraCamposAuxiliares
Imports Newtonsoft.Json
Public Class ThreadConexion

    ''' <summary>
    ''' Holds the outcome of reading or handling one server message. run branches on acc, and
    ''' responderServer decides whether payload is written back to the server.
    ''' </summary>
    Public Class Respuesta
        Public acc As String    'connect,reconnect,applet,response,android,reset,resetTrans
        Public payload As String
        Public resultado As Boolean 'connect,reconnect : true o false
        Public imei As String
        Public responderServer As Boolean
    End Class

    Private logs As New SYNEVIALogs("logs")
    Private logsAPDU As New SYNEVIALogs("APDU")
    ''' <summary>
    ''' Sets how long run waits for a single server message. When it runs out, run clears
    ''' serverConectado, and the next pass of the loop reconnects.
    ''' </summary>
    Private timeoutMilisegundosConexionServer As Integer = 600000 '10 minutos
    Private conexionTarjeta As clUtilidades.conexionTarjeta
    Private puertoConexion As Integer
    Private nombreConexion As String
    ''' <summary>
    ''' Is shared by run, esperarComandoServer and cerrarConexion. While it is False, each pass of
    ''' run calls conectarServer before waiting for a command.
    ''' </summary>
    Public serverConectado As Boolean = False
    Private conexionServer As TcpClient
    Private streamServer As NetworkStream
    ''' <summary>
    ''' Guards run's loop. It is cleared by cerrarConexion, by a cancelled read in
    ''' esperarComandoServer, or by an exception caught inside the loop.
    ''' </summary>
    Public threadActivo As Boolean = False
    Private idCliente As Integer = 0
    Private lector As clReader.Lector = Nothing
    Private reader As New clReader
    Private nombreTarjetaEmpresa As String
    ''' <summary>
    ''' Together with numeroIntentoProcesado, tracks ATR requests. A new imei resets the counter and
    ''' PROTOCOLO_BASE, while a repeated imei only increments the counter.
    ''' </summary>
    Private ultimoImeiProcesado As String
    Private numeroIntentoProcesado As Integer = 0
    ''' <summary>
    ''' Is Shared, so one Cancel on this source aborts the pending ReadAsync of every instance, and
    ''' each of those run loops then stops.
    ''' </summary>
    Public Shared cancellationTokenSource As New CancellationTokenSource()
    Public Shared token As CancellationToken = cancellationTokenSource.Token

    ''' <summary>
    ''' nombreConexion is set only for the two listed ports. For any other port it stays Nothing,
    ''' and log lines just lack the connection name.
    ''' </summary>
    Public Sub New(credenciales As conexionTarjeta, puerto As Integer, objreader As clReader)
        conexionTarjeta = credenciales
        serverConectado = False
        puertoConexion = puerto
        reader = objreader

        If puerto = 8011 Then
            nombreConexion = "Ruptela"
        End If
        If puerto = 8012 Then
            nombreConexion = "Teltonika"
        End If

    End Sub

    ''' <summary>
    ''' Clearing both flags lets run's loop end after its current await. If no client was ever
    ''' created, Dispose throws and the error is only logged.
    ''' </summary>
    Public Sub cerrarConexion()
        Try
            threadActivo = False
            serverConectado = False
            conexionServer.Dispose()
        Catch ex As Exception
            logs.escribir(nombreConexion & ". Error en cerrarConexion. err=" & ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' Parses "action;command[;imei]" and builds the reply. For example, "apdu;X;Y" gives accion
    ''' "apdu", comando "X" and imei "Y". Any exception returns payload "reconectar" with
    ''' responderServer True, so run sends that text back to the server.
    ''' </summary>
    Private Function procesarPeticion(peticion As String, idTarjetaEmpresa As String) As Respuesta
        Dim r As New Respuesta
        Dim apduRetorno As String = ""
        Try
            Dim accion As String
            ' The reader entry is looked up by the card icc. A missing key throws, and the Catch
            ' produces the reconnect reply.
            Dim lec As clReader.Lector = clReader.hsLectores(conexionTarjeta.icc)
            peticion = peticion.Replace(vbLf, "")

            ' A message without a semicolon has no split(1), so the indexing throws and ends in
            ' the Catch.
            Dim split As String() = peticion.Split(";")
            accion = split(0)
            Dim comando = split(1)
            Dim imei = ""

            If split.Length > 2 Then
                imei = split(2)
            End If


            'Creamos los logs para el imei
            Dim logscliente As SYNEVIALogs

            ' This per-imei log is written only at the end, and only when a reply is going to the
            ' server.
            logscliente = New SYNEVIALogs(imei)

            r.acc = accion
            Select Case accion
                ' conectarServer checks for this acc to decide that the login succeeded. Nothing
                ' is sent back.
                Case "connectok"
                    r.payload = comando
                    r.responderServer = False
                Case "mensaje"
                    r.payload = comando
                    r.responderServer = False

                    ' When the server reports a failed download, PROTOCOLO_BASE takes the other
                    ' value from PROTOCOLO_GENERAL: 2 gives 1, and anything else gives 2.
                    If (InStr(comando, "Try again with device") > 0) Then
                        If (clReader.PROTOCOLO_GENERAL = 2) Then
                            logs.escribir("Error de  descarga. Cambio de protocolo a T0", False)
                            clReader.PROTOCOLO_BASE = 1
                        Else
                            logs.escribir("Error de  descarga. Cambio de protocolo a T1", False)
                            clReader.PROTOCOLO_BASE = 2
                        End If
                    End If

                    actualizarLogsPantalla(conexionTarjeta.nombreCliente & "-" & nombreConexion & "-" & lec.nombreTarjetaEmpresa & "," & comando, True)
                Case "atr", "atrTeltonika"


                        ' The first ATR for an imei resets the attempt counter and PROTOCOLO_BASE
                        ' to 2. A repeated one keeps the current protocol and counts one more
                        ' attempt. For example, imeis A, A, B give counter values 0, 1, 0.
                        If (imei <> ultimoImeiProcesado) Then
                            logs.escribir("ATR de un nuevo imei=" & imei & ". El protocolo BASE se establece el por defecto", False)
                            ultimoImeiProcesado = imei
                            numeroIntentoProcesado = 0
                            clReader.PROTOCOLO_BASE = 2
                        Else
                            logs.escribir("ATR de mismo imei=" & imei & ". El protocolo no se cambia", False)
                            numeroIntentoProcesado += 1
                        End If

                        ' The reader is connected before lec.Atr is read. That value goes back as
                        ' a query-string payload with the imei and the card icc.
                        reader.conectarLector(lec.nombreLector, True)
                        Dim valorAtr As String = lec.Atr

                    logs.escribir(nombreConexion & ". Protocolo=" & lec.protocolo & ". ATR=" & valorAtr, False)
                    r.responderServer = True
                    r.payload = "acc=" & "atr" & "&payload=" & valorAtr & "&imei=" & imei & "&numeroTarjetaEmpresa=" & lec.CardIcc

                    actualizarLogsPantalla(conexionTarjeta.nombreCliente & "-" & nombreConexion & "-" & lec.nombreTarjetaEmpresa & ",Start tacho download from " & comando & ",imei=" & imei, True)

                ' Both actions follow the same path. They differ only in the reader call that
                ' sends the command: requestAPDU for "apdu", enviarComandoAPDU for the other.
                Case "apdu", "apduTeltonika"
                    r.responderServer = True
                    If (lec.idLector = 0) Then 'Esto pasa cuando se reinicia el servidor y reconectan los equipos. cogemos la referencia antigua del lector.
                        reader.conectarLector(lec.nombreLector, False)
                    End If
                    Dim apdu As String
                    If (accion = "apdu") Then
                        apdu = reader.requestAPDU(lec.idLector, lec.protocolo, comando)
                    Else
                        apdu = reader.enviarComandoAPDU(lec.idLector, lec.protocolo, comando)
                    End If

                    ' Dashes are stripped from the reader reply, so "A-B-C" becomes "ABC".
                    apdu = apdu.Replace("-", "")
                    Me.logs.escribir(nombreConexion & ". Protocolo=" & lec.protocolo & ". llega " & comando & "=>" & apdu, False)
                    ' An empty reply is treated as a protocol failure. PROTOCOLO_GENERAL is
                    ' switched between 2 and 1, the reader is reconnected, and the same command is
                    ' retried once. An empty result from that retry is sent back as is.
                    If (apdu = "") Then 'Ha habido algun error y cambiamos de protocolo
                        If (clReader.PROTOCOLO_GENERAL = 2) Then
                            logs.escribir("APDU vacio. Cambio de protocolo a T0", False)
                            clReader.PROTOCOLO_GENERAL = 1
                        Else
                            logs.escribir("APDU vacio. Cambio de protocolo a T1", False)
                            clReader.PROTOCOLO_GENERAL = 2
                        End If
                        reader.conectarLector(lec.nombreLector, False)
                        apdu = If(accion = "apdu", reader.requestAPDU(lec.idLector, lec.protocolo, comando), reader.enviarComandoAPDU(lec.idLector, lec.protocolo, comando))
                        apdu = apdu.Replace("-", "")
                    End If
                    ' Both variants report acc=apdu to the server. enviarServer later appends the
                    ' windows, ver and versionWinscard fields.
                    r.payload = "acc=" & "apdu" & "&payload=" & apdu & "&imei=" & imei & "&numeroTarjetaEmpresa=" & lec.CardIcc
                ' Makes a single attempt with enviarComandoAPDU and no retry on an empty reply.
                ' The exchange goes to the screen log instead of the connection log.
                Case "apduTeltonikaOLD"
                    r.responderServer = True
                    If (lec.idLector = 0) Then 'Esto pasa cuando se reinicia el servidor y reconectan los equipos. cogemos la referencia antigua del lector.
                        reader.conectarLector(lec.nombreLector, False)
                    End If
                    Dim apdu As String


                    apdu = reader.enviarComandoAPDU(lec.idLector, lec.protocolo, comando)
                    apdu = apdu.Replace("-", "")
                    actualizarLogsPantalla("nos llega " & comando & ". apdu=" & apdu, False)
                    r.payload = "acc=" & "apdu" & "&payload=" & apdu & "&imei=" & imei & "&numeroTarjetaEmpresa=" & lec.CardIcc
                ' responderServer is False, so run writes nothing back for "salir" and simply
                ' waits for the next message.
                Case "disconnect"
                    r.payload = "salir"
                    r.responderServer = False
                    Console.Write("apdu : " & apduRetorno)

            End Select
            ' Only exchanges that produce a reply reach the per-imei log.
            If r.responderServer Then logscliente.escribir(nombreConexion & ". " & peticion & " => " & r.payload, False)
        Catch ex As Exception
            actualizarLogsPantalla(nombreConexion & "-General procesarPeticion error. peticion=" & peticion & ", error=" & ex.Message & ex.StackTrace, False)
            r.payload = "reconectar"
            r.responderServer = True
            Console.Write("reconnectar : ")
        Finally
            ' Assigning to the function name inside Finally returns r whether or not the Catch
            ' ran.
            procesarPeticion = r
        End Try
    End Function
    Public Shared Function CONTROL_CODE() As Integer

    End Function

    ''' <summary>
    ''' Disposes the TCP client. A failure is reported on screen instead of being thrown.
    ''' </summary>
    Private Sub desconectarServer()
        Try
            threadActivo = True
            conexionServer.Dispose()
        Catch ex As Exception
            actualizarLogsPantalla(nombreConexion & "-Error on desconectar" & ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' Is an Async Sub, so callers cannot await it. Each pass either connects, or waits for one
    ''' server message and answers it. The loop runs until threadActivo is cleared or
    ''' clReader.loopLectorActivo turns False.
    ''' </summary>
    Public Async Sub run()
        Me.threadActivo = True
        logs.escribir("thread de " & Me.nombreConexion & " iniciado", False)

        Do While (Me.threadActivo = True) And clReader.loopLectorActivo
            Try

                If (serverConectado = False) Then 'En conectarServer se establece la conexion con el servidor y la lectura de la tarjeta
                    ' When conectarServer throws, it already sleeps 5 seconds, and the Else below
                    ' adds 5 more. Failed attempts are therefore spaced about 10 seconds apart, or
                    ' 5 when the login reply is simply empty.
                    serverConectado = Await conectarServer(Me.conexionTarjeta, puertoConexion)
                End If

                If (serverConectado) Then
                    ' This local source shadows the Shared one and only cancels the delay. The
                    ' read keeps using the Shared token.
                    Dim cancellationTokenSource = New CancellationTokenSource()
                    Dim delayTask = Task.Delay(Me.timeoutMilisegundosConexionServer, cancellationTokenSource.Token)
                    Dim commandTask = esperarComandoServer(Me.conexionTarjeta.icc)

                    Dim resp As Respuesta
                    Try
                        ' Usar Task.WhenAny para que uno u otro quede listo: la tarea que llega o el delay
                        If (Await Task.WhenAny(commandTask, delayTask)) Is commandTask Then
                            ' La tarea recibe una respuesta antes de que se cumpla el timeout
                            cancellationTokenSource.Cancel() ' Cancelar el delay, ya que no se necesita
                            ' Awaiting the finished task returns its Respuesta without blocking.
                            resp = Await commandTask
                        Else
                            ' After a timeout, the next pass calls conectarServer, which disposes
                            ' the old client before opening a new one.
                            logs.escribir("Timeout al esperar respuesta del servidor.", False)
                            resp = New Respuesta With {.acc = "timeout", .payload = "No hubo respuesta del servidor dentro del tiempo establecido."}
                        End If


                    Catch ex As Exception
                        logs.escribir("Error inesperado: " & ex.Message, False)
                        resp = New Respuesta With {.acc = "errorServer", .payload = "Error inesperado durante la espera de comando."}
                    Finally
                        cancellationTokenSource.Dispose()
                    End Try

                    ' esperarComandoServer only yields "ok" or "errorServer". "timeout" comes from
                    ' the delay branch above.
                    Select Case resp.acc
                        Case "timeout"
                            serverConectado = False
                        Case "errorServer" 'Hemos desconectado del servidor web. Es normal de vez en cuando. De threadConexiones 90 desconexiones por hora. frecuencia=600000
                            serverConectado = False
                        Case "ok"
                            ' The parsed result replaces resp. Its payload is an ATR or APDU
                            ' answer, or "reconectar", and is written back on the same stream.
                            resp = procesarPeticion(resp.payload, Me.conexionTarjeta.icc)

                            If resp.responderServer Then
                                Await enviarServer(resp.payload, False)
                            End If
                    End Select

                Else
                    ' This branch is reached only after conectarServer returned False on this
                    ' pass.
                    Thread.Sleep(5000)
                End If
            Catch ex As Exception
                ' An exception here ends the loop for good. A timeout or server error only forces
                ' a reconnect.
                logs.escribir("Error en threadConexion.run.exception normal." & Me.nombreConexion & " err=" & ex.Message, False)
                threadActivo = False
                serverConectado = False
            End Try

        Loop
        Try
            serverConectado = False
            ' Dispose throws when no client was ever created, and that is only logged below.
            conexionServer.Dispose()
            logs.escribir("Salimos del threadConexion.run." & Me.nombreConexion, False)
        Catch ex As Exception
            logs.escribir("Error gordo al salir del thread de " & Me.nombreConexion & ". err=" & ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' Opens a fresh TCP link and sends a login query with the user and password URL-escaped, then
    ''' reads exactly one reply. Only a reply parsed as connectok counts as connected. For example,
    ''' "connectok;X" returns True, while "mensaje;X" returns False after being shown on screen.
    ''' </summary>
    Private Async Function conectarServer(conexionTarjeta As clUtilidades.conexionTarjeta, puerto As Integer) As Task(Of Boolean)
        Dim estado As Boolean = False
        Dim msg As String = ""
        Try
            ' The lookup throws when the icc is missing from hsListadoTarjetas, which ends in the
            ' Catch and a False result.
            Dim tarjeta = clReader.hsListadoTarjetas(conexionTarjeta.icc)
            Dim mensajeConexion = "acc=conectar&user=" & Uri.EscapeDataString(conexionTarjeta.user) & "&password=" & Uri.EscapeDataString(conexionTarjeta.password) & "&numeroTarjetaEmpresa=" & conexionTarjeta.icc
            ' The previous client is disposed first, so a reconnect leaves only one socket open
            ' per instance.
            Me.conexionServer?.Dispose()
            Me.conexionServer = New TcpClient(conexionTarjeta.server, puerto)
            ' Sends are limited to 5 seconds. Keep-alive lets the operating system detect a dead
            ' peer during the long read wait.
            Me.conexionServer.SendTimeout = 5000
            Me.conexionServer.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, True)
            Me.streamServer = conexionServer.GetStream

            msg = Await enviarServer(mensajeConexion, True) 'Primer intento de conexion. Solo se reintenta con reconnect.

            If (msg <> "") Then 'Conectamos con el server
                Dim respuestaConexion As Respuesta = Me.procesarPeticion(msg, conexionTarjeta.icc)
                If (respuestaConexion.acc = "connectok") Then
                    estado = True
                    actualizarLogsPantalla("Tarjeta " & conexionTarjeta.nombreTarjeta & " conectada con servidor " & Me.nombreConexion & " en " & conexionTarjeta.server, True)
                End If
            Else
                estado = False
            End If

        Catch ex As Exception
            logs.escribir(nombreConexion & ".Error en conectarServer. err=" & ex.Message, False)
            estado = False
            Thread.Sleep(5000)
        End Try
        Return estado

    End Function
    ' Método para escuchar los comandos del servidor
    Private Async Function esperarComandoServer(idTarjetaEmpresa As String) As Task(Of Respuesta)
        ' Whatever a single ReadAsync returns is treated as one whole message. The array has
        ' indices 0 to 1024.
        Dim comando(1024) As Byte
        Dim resp As New Respuesta

        Try

            ' Uses the Shared token, so cancelling ThreadConexion.cancellationTokenSource ends
            ' this wait and, through the Catch below, the run loop.
            Dim bytesRead As Integer = Await streamServer.ReadAsync(comando, 0, comando.Length, token) ' esperamos al mensaje del server. BLOQUEADO


            ' Zero bytes means the server closed its end, which run handles as errorServer and
            ' reconnects.
            If bytesRead > 0 Then
                ' Convertir el comando recibido a formato string
                Dim mensajeRecibido As String = Encoding.ASCII.GetString(comando, 0, bytesRead)
                mensajeRecibido = mensajeRecibido.Replace(vbLf, "")
                resp.acc = "ok"
                resp.payload = Trim(mensajeRecibido)
            Else
                logs.escribir(nombreConexion & "Conexión cerrada por el servidor.", False)
                resp.acc = "errorServer"
                resp.payload = ""
            End If

        Catch ex As OperationCanceledException
            ' Clearing both flags makes run stop instead of reconnecting.
            logs.escribir("OperationCanceledException. cerramos " & nombreConexion & " para la tarjeta " & nombreTarjetaEmpresa, False)
            resp.acc = "errorServer"
            resp.payload = ""
            threadActivo = False
            serverConectado = False
        Catch ex As Exception
            ' Other read failures, such as a disposed stream, also yield errorServer, so run
            ' reconnects.
            logs.escribir(nombreConexion & ". Error en esperarComandoServer. err=" & ex.Message, False)
            resp.acc = "errorServer"
            resp.payload = ""
        End Try

        Return resp
    End Function

    ''' <summary>
    ''' Appends the client identity fields and writes the request. When esperarRespuesta is True, it
    ''' reads one message. It returns that message, or "" on any failure or when no reply is wanted,
    ''' and conectarServer treats "" as not connected.
    ''' </summary>
    Public Async Function enviarServer(peticion As String, Optional esperarRespuesta As Boolean = False) As Task(Of String)
        Dim msg As String = ""

        Try
            peticion += "&windows=yes" & "&ver=" & frmPrincipal.version.ToString & "&versionWinscard=" & frmPrincipal.versionWinscard 'Añadimos en windows=yes para que el servidor sepa que viene del cliente de escritorio pensado para tacograficos 20_10_2020
            Dim arr As Byte() = transformarCadena(peticion)
            ' This write is synchronous and bounded by the 5-second SendTimeout set in
            ' conectarServer. A failure lands in the Catch and returns "".
            Me.streamServer.Write(arr, 0, arr.Length) 'enviamos al server cad

            If (esperarRespuesta) Then 'solo en el caso de que se espere respuesta. Primer intento de conexion.
                Dim r As Respuesta = Await esperarComandoServer(conexionTarjeta.icc)
                ' Any result other than "ok" means the server closed the link or the read failed.
                If (r.acc = "ok") Then
                    msg = r.payload
                    logs.escribir(nombreConexion & "Mensaje recibido del servidor: " & msg, False)
                Else 'desconexion con el servidor
                    msg = ""
                    logs.escribir(nombreConexion & "error en enviarServer. acc<>ok", False)

                End If
            End If

        Catch ex As Exception
            msg = ""
        End Try
        Return msg
    End Function

End Class
