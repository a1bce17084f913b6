Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports System.Threading

' Los trabajos del programa con el lector de stubs/winscard (WINSCARD_LECTORES) y un servidor que es la propia prueba
Public Class PruebasTachoDirect
    Implements IDisposable

    Private Const ICC_UNO As String = "000004541E0721043865395F303620202038455300563878059000"
    Private Const ICC_DOS As String = "000004541E072104386539AB303620202038455300563999019000"
    Private Const ATR_UNO As String = "3B9F96801FC78031E073FE211B63E0001A0100E7"
    ''' <summary>
    ''' Reader lines are name;ATR;ICC data;protocols. The ICC data followed by 9000 equals ICC_UNO,
    ''' matching the status word kept in CardIcc. Lector Dos offers only T0.
    ''' </summary>
    Private Const LECTOR_UNO As String = "Lector Uno;" & ATR_UNO & ";000004541E0721043865395F30362020203845530056387805;T0 T1"
    Private Const LECTOR_DOS As String = "Lector Dos;3B02;000004541E072104386539AB30362020203845530056399901;T0"
    ''' <summary>
    ''' A new temporary folder per test instance keeps logs, the card file and the reader file
    ''' separate between tests.
    ''' </summary>
    Private ReadOnly carpeta As String = Path.Combine(Path.GetTempPath(), "tachodirect-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly mensajesPantalla As New ConcurrentQueue(Of String)
    Private escucha As TcpListener
    Private peer As TcpClient
    Private hilo As ThreadConexion

    ''' <summary>
    ''' xUnit builds one instance per test. Logs and the card file are sent to the folder, both
    ''' readers start with cards, the card file starts empty, and the shared protocols are reset
    ''' because some tests change them.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(carpeta)
        SYNEVIALogs.pathLogs = carpeta
        frmPrincipal.ficheroTarjetas = Path.Combine(carpeta, "tarjetas.txt")
        frmPrincipal.version = New Version(1, 0)
        Environment.SetEnvironmentVariable("WINSCARD_LECTORES", Path.Combine(carpeta, "lectores.txt"))
        ponerLectores(LECTOR_UNO, LECTOR_DOS)
        registrar()
        clReader.PROTOCOLO_BASE = 2
        clReader.PROTOCOLO_GENERAL = 2
        AddHandler clUtilidades.evtActualizarLogsPantalla, AddressOf mostrar
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler clUtilidades.evtActualizarLogsPantalla, AddressOf mostrar
        hilo?.cerrarConexion()
        peer?.Close()
        escucha?.Stop()
        ' A new instance is enough to stop everything, because the loop thread, flags and
        ' dictionaries are all Shared.
        Call New clReader().detenerProcesoGlobal()
    End Sub

    Private Sub mostrar(mensaje As String, porPantalla As Boolean)
        If porPantalla Then mensajesPantalla.Enqueue(mensaje)
    End Sub

    Private Sub ponerLectores(ParamArray lineas() As String)
        File.WriteAllLines(Path.Combine(carpeta, "lectores.txt"), lineas)
    End Sub

    Private Sub registrar(ParamArray iccs() As String)
        ' Each line follows the format read by cargarFicheroTarjetas. The card name comes from
        ' Substring(44, 6); for ICC_UNO that gives "Tarjeta 387805". The password contains & and a
        ' space so that URL encoding is checked.
        File.WriteAllLines(frmPrincipal.ficheroTarjetas, iccs.Select(Function(icc) icc & ",localhost,empresa,cla&ve 1,Tarjeta " & icc.Substring(44, 6) & ",Transportes"))
    End Sub

    ''' <summary>
    ''' Polls every 50 ms for up to 10 s, then asserts the condition, so a timeout fails the test
    ''' instead of hanging it.
    ''' </summary>
    Private Shared Sub esperar(condicion As Func(Of Boolean))
        Dim limite As Date = Date.Now.AddSeconds(10)
        Do Until condicion() OrElse Date.Now > limite
            Thread.Sleep(50)
        Loop
        Assert.True(condicion())
    End Sub

    Private Shared Function leerTrama(stream As NetworkStream) As String
        ' Frames from the program start with a 4-byte big-endian length. Reversing it suits
        ' BitConverter on little-endian machines, so 00 00 00 1A reads as 26 bytes of UTF-8.
        Dim cabecera As Byte() = leer(stream, 4)
        Array.Reverse(cabecera)
        Return Encoding.UTF8.GetString(leer(stream, BitConverter.ToInt32(cabecera, 0)))
    End Function

    Private Shared Function leer(stream As NetworkStream, longitud As Integer) As Byte()
        Dim datos(longitud - 1) As Byte
        Dim leidos As Integer = 0
        ' Read can return fewer bytes than asked for, so it loops. A zero means the peer closed
        ' the connection, which throws.
        Do While leidos < longitud
            Dim n As Integer = stream.Read(datos, leidos, longitud - leidos)
            If n = 0 Then Throw New EndOfStreamException()
            leidos += n
        Loop
        Return datos
    End Function

    Private Shared Sub escribir(stream As NetworkStream, linea As String)
        ' Commands to the program are newline-terminated text, unlike the length-prefixed frames
        ' coming back.
        Dim datos As Byte() = Encoding.UTF8.GetBytes(linea & vbLf)
        stream.Write(datos, 0, datos.Length)
    End Sub

    ' El servidor pide y devuelve el payload de la respuesta
    Private Shared Function pedir(stream As NetworkStream, linea As String) As String
        escribir(stream, linea)
        Dim respuesta As String = leerTrama(stream)
        ' Responses are &-separated key=value pairs, and "payload=" is 8 characters long, hence
        ' Substring(8).
        Return respuesta.Split("&"c).First(Function(c) c.StartsWith("payload=")).Substring(8)
    End Function

    Private Function aceptar() As NetworkStream
        Dim aceptacion = escucha.AcceptTcpClientAsync()
        Assert.True(aceptacion.Wait(10000))
        peer = aceptacion.Result
        ' The 10 s receive timeout turns a missing frame into a failure instead of a hang. The
        ' socket is kept in peer so tests and Dispose can close it.
        peer.ReceiveTimeout = 10000
        Return peer.GetStream()
    End Function

    ' Conecta la tarjeta con un servidor que escucha aquí, como lo hace iniciarProcesoComunicaciones
    Private Function conectar(icc As String) As NetworkStream
        ' Port 0 lets the system pick a free port, which is handed to ThreadConexion so no fixed
        ' port is needed.
        escucha = New TcpListener(IPAddress.Loopback, 0)
        escucha.Start()
        Dim reader As New clReader()
        reader.cargarLectores()
        registrar(icc)
        clReader.cargarFicheroTarjetas()
        clReader.loopLectorActivo = True
        hilo = New ThreadConexion(clReader.hsListadoTarjetas(icc), CType(escucha.LocalEndpoint, IPEndPoint).Port, reader)
        Dim hiloRun As New Thread(AddressOf hilo.run) With {.IsBackground = True}
        hiloRun.Start()
        Dim stream As NetworkStream = aceptar()
        ' The first frame must be a login carrying the card's credentials, with the password
        ' URL-encoded, and the test answers with connectok.
        Assert.StartsWith("acc=conectar&user=empresa&password=cla%26ve%201&numeroTarjetaEmpresa=" & icc & "&", leerTrama(stream))
        escribir(stream, "connectok;Conectado")
        esperar(Function() hilo.serverConectado)
        Return stream
    End Function

    <Fact>
    Public Sub Arranque_recortaLogsA20MegasSinBloquearlos()
        Dim ficheroLogs As String = Path.Combine(carpeta, "logs.txt")
        ' 3 MiB of bytes repeating every 251 positions. After trimming to 2 MiB, the last byte
        ' still equals the original last byte, which shows the end of the file is what remains.
        File.WriteAllBytes(ficheroLogs, Enumerable.Range(0, 3 * 1048576).Select(Function(i) CByte(i Mod 251)).ToArray())
        clUtilidades.recortarFichero(ficheroLogs, 2)
        Dim recortado As Byte() = File.ReadAllBytes(ficheroLogs)
        Assert.Equal(2 * 1048576, recortado.Length)
        Assert.Equal(CByte((3 * 1048576 - 1) Mod 251), recortado.Last())

        ' A 20 MiB limit leaves the 2 MiB file as it is. The following append must succeed, which
        ' shows the trim left no handle open on the file.
        clUtilidades.recortarFichero(ficheroLogs, 20)
        Call New SYNEVIALogs("logs").escribir("después de recortar", False)
        Assert.EndsWith("después de recortar" & Environment.NewLine, File.ReadAllText(ficheroLogs))
    End Sub

    <Fact>
    Public Sub Lectores_detectaTarjetasYVigilaLasQueSePonenYQuitan()
        registrar(ICC_UNO, ICC_DOS)
        Dim reader As New clReader()
        Dim avisos As Integer = 0
        AddHandler reader.evtActualizarListaTarjetas, Sub() Interlocked.Increment(avisos)
        reader.iniciarProcesoGlobal()
        Assert.Equal({ICC_UNO, ICC_DOS}, clReader.hsLectores.Keys.OrderBy(Function(k) k))
        Dim lector As clReader.Lector = clReader.hsLectores(ICC_UNO)
        ' Lector Uno offers T0 and T1, and connecting with mask 3 gives protocol 2. The card name
        ' reaches the Lector from the card file.
        Assert.Equal(("Lector Uno", ATR_UNO, 2), (lector.nombreLector, lector.Atr, lector.protocolo))
        Assert.Equal("Tarjeta 387805", lector.nombreTarjetaEmpresa)
        esperar(Function() avisos > 0)

        ' A line holding only the reader name means a reader with no card. The test expects the
        ' card to be dropped and its connections closed, then recreated once the card is back,
        ' since the server process is still active.
        ponerLectores("Lector Uno", LECTOR_DOS)
        esperar(Function() Not clReader.hsLectores.ContainsKey(ICC_UNO))
        Assert.False(clReader.hsListadoTarjetas(ICC_UNO).tarjetaConectadaUSB)
        Assert.Null(clReader.hsListadoTarjetas(ICC_UNO).threadConexionRuptela)
        Dim avisosSinTarjeta As Integer = avisos
        ponerLectores(LECTOR_UNO, LECTOR_DOS)
        esperar(Function() clReader.hsLectores.ContainsKey(ICC_UNO) AndAlso clReader.hsListadoTarjetas(ICC_UNO).threadConexionRuptela IsNot Nothing)
        esperar(Function() avisos > avisosSinTarjeta)
    End Sub

    <Fact>
    Public Sub NuevaTarjeta_seRegistraEnElServidorYSeGuarda()
        ' Fixed port 8011, the port the registration form uses. The reply is sent without a length
        ' prefix, and the 300 dots check that a long client name is saved whole.
        escucha = New TcpListener(IPAddress.Loopback, 8011)
        escucha.Start()
        Dim peticion As String = ""
        Dim cliente As String = "Transportes Perez" & New String("."c, 300)
        Dim servidor As Task = Task.Run(Sub()
                                            Dim stream As NetworkStream = aceptar()
                                            peticion = leerTrama(stream)
                                            Dim respuesta As Byte() = Encoding.UTF8.GetBytes("ok;Camion 1*" & cliente)
                                            stream.Write(respuesta, 0, respuesta.Length)
                                        End Sub)
        Using frm As New frmNuevaTarjeta(ICC_UNO)
            frm.Show()
            frm.txtServer.Text = "localhost"
            frm.txtUser.Text = "empresa"
            frm.txtPassword.Text = "cla&ve 1"
            frm.txtNombreTarjeta.Text = "Camion 1"
            frm.botGuardarTarjeta.PerformClick()
        End Using
        Assert.True(servidor.Wait(10000))
        Assert.StartsWith("acc=registrarTarjetaWindows&user=empresa&password=cla%26ve%201&numeroTarjetaEmpresa=" & ICC_UNO & "&nombreTarjeta=Camion%201&", peticion)
        clReader.cargarFicheroTarjetas()
        Dim conexion As clUtilidades.conexionTarjeta = clReader.hsListadoTarjetas(ICC_UNO)
        Assert.Equal(("localhost", "empresa", "cla&ve 1", "Camion 1", cliente), (conexion.server, conexion.user, conexion.password, conexion.nombreTarjeta, conexion.nombreCliente))

        escucha.Stop()
        ' With the listener stopped, a request to that port must report failure instead of
        ' throwing.
        Assert.False(clUtilidades.peticionServer("localhost", 8011, "acc=registrarTarjetaWindows").resultadoPeticion)
    End Sub

    <Fact>
    Public Sub Pantalla_listaLasTarjetasYBorraUna()
        registrar(ICC_UNO, ICC_DOS)
        ' Only Lector Uno has a card, so the second card's reader column is expected to be empty.
        ponerLectores(LECTOR_UNO)
        Dim reader As New clReader()
        reader.cargarLectores()
        clReader.cargarFicheroTarjetas()
        clReader.loopLectorActivo = True
        reader.iniciarProcesoComunicaciones()
        Dim conexionUno As ThreadConexion = clReader.hsListadoTarjetas(ICC_UNO).threadConexionRuptela
        Using frm As New frmPrincipal()
            frm.actualizarListaTarjetas() 'añade las filas
            frm.actualizarListaTarjetas() 'y pone el estado de sus conexiones
            Dim filas = frm.dgTarjetas.Rows.Cast(Of DataGridViewRow)().Select(Function(f) String.Join("|", f.Cells("clmNombreTarjeta").Value, f.Cells("clmNombreCliente").Value, f.Cells("clmServer").Value, f.Cells("clmConectadaUSB").Value))
            Assert.Equal({"Tarjeta 387805|Transportes|localhost|Lector Uno", "Tarjeta 399901|Transportes|localhost|"}, filas)
            ' The Ruptela status cell is expected to hold the unchecked image.
            Assert.Equal(Global.TachoDirect.My.Resources.unchecked.GetPixel(0, 0), CType(frm.dgTarjetas.Rows(0).Cells("clmConectadaServerR").Value, Bitmap).GetPixel(0, 0))

            ' borrarTarjetaLocal is not public, so it is called through reflection. The test then
            ' expects the row, the file line and the dictionary entry to be gone and the
            ' connection thread stopped.
            GetType(frmPrincipal).GetMethod("borrarTarjetaLocal", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frm, {ICC_UNO})
            Assert.Equal({"Tarjeta 399901"}, frm.dgTarjetas.Rows.Cast(Of DataGridViewRow)().Select(Function(f) f.Cells("clmNombreTarjeta").Value))
        End Using
        Assert.DoesNotContain(ICC_UNO, File.ReadAllText(frmPrincipal.ficheroTarjetas))
        Assert.False(clReader.hsListadoTarjetas.ContainsKey(ICC_UNO))
        Assert.False(conexionUno.threadActivo)
    End Sub

    <Fact>
    Public Sub Conexion_seConectaConSuUsuarioYReconectaTrasUnaCaida()
        conectar(ICC_UNO)
        esperar(Function() mensajesPantalla.Any(Function(m) m.StartsWith("Tarjeta Tarjeta 387805 conectada con servidor")))
        ' Closing the socket from the server side must make the program reconnect and log in again
        ' with the same credentials.
        peer.Close()
        Dim stream As NetworkStream = aceptar()
        Assert.StartsWith("acc=conectar&user=empresa&password=cla%26ve%201", leerTrama(stream))
    End Sub

    <Fact>
    Public Sub Descarga_respondeConLaTarjetaYMuestraLosMensajes()
        Dim stream As NetworkStream = conectar(ICC_UNO)
        escribir(stream, "atr;Ruptela;356307042441013")
        ' The &windows= suffix is cut off before comparing, leaving the ATR, imei and ICC.
        Assert.Equal("acc=atr&payload=" & ATR_UNO & "&imei=356307042441013&numeroTarjetaEmpresa=" & ICC_UNO, leerTrama(stream).Split({"&windows="}, StringSplitOptions.None)(0))
        Assert.Equal("9000", pedir(stream, "apdu;00A4020C020002;356307042441013"))
        Assert.Equal(ICC_UNO, pedir(stream, "apdu;00B0000019;356307042441013"))
        ' The reader's answer is passed back as the payload as it is.
        Assert.Equal("6A82", pedir(stream, "apduTeltonika;00A4020C020501;356307042441013"))
        escribir(stream, "mensaje;Descarga terminada;356307042441013")
        esperar(Function() mensajesPantalla.Contains("Transportes--Tarjeta 387805,Descarga terminada"))
        ' Each imei gets its own log file, holding the command and the frame sent back.
        Assert.Contains("apdu;00B0000019;356307042441013 => acc=apdu&payload=" & ICC_UNO, File.ReadAllText(Path.Combine(carpeta, "356307042441013.txt")))
    End Sub

    <Fact>
    Public Sub Descarga_cambiaDeProtocoloSiLaTarjetaNoResponde()
        ' ICC_DOS offers only T0, so reconnecting with PROTOCOLO_GENERAL 2 at the start of the
        ' download is expected to leave a zero handle. The next APDU must still succeed, with both
        ' the general protocol and the card's protocol at 1.
        Dim stream As NetworkStream = conectar(ICC_DOS) 'sólo habla T0
        pedir(stream, "atr;Ruptela;356307042441013")
        Assert.Equal(IntPtr.Zero, clReader.hsLectores(ICC_DOS).idLector)
        Assert.Equal("9000", pedir(stream, "apdu;00A4020C020002;356307042441013"))
        Assert.Equal((1, 1), (clReader.PROTOCOLO_GENERAL, clReader.hsLectores(ICC_DOS).protocolo))

        pedir(stream, "atrTeltonika;Teltonika;356307042441099") 'Teltonika repite el comando tal cual
        pedir(stream, "apduTeltonika;0CB000000997018B8E0494DDC2D9;356307042441099")
        ' A Teltonika APDU must be logged as received, without the extra byte, and sent with
        ' protocol 1.
        Assert.EndsWith("Protocolo=1. 0CB000000997018B8E0494DDC2D9=>6A82", File.ReadAllLines(Path.Combine(carpeta, "APDU.txt")).Last())
    End Sub

    <Fact>
    Public Sub Descarga_tryAgainWithDeviceCambiaElProtocoloDeLaSiguiente()
        Dim stream As NetworkStream = conectar(ICC_UNO)
        pedir(stream, "atr;Ruptela;356307042441013")
        Assert.Equal(2, clReader.hsLectores(ICC_UNO).protocolo)
        escribir(stream, "mensaje;Try again with device;356307042441013")
        esperar(Function() clReader.PROTOCOLO_BASE = 1)
        pedir(stream, "atr;Ruptela;356307042441013")
        Assert.Equal(1, clReader.hsLectores(ICC_UNO).protocolo)
        pedir(stream, "atr;Ruptela;356307042441099")
        Assert.Equal(2, clReader.hsLectores(ICC_UNO).protocolo)
    End Sub

    <Fact>
    Public Sub APDU_llevanElByteExtraQueEsperaLaTarjeta()
        Dim reader As New clReader()
        reader.cargarLectores()
        Dim lector As clReader.Lector = clReader.hsLectores(ICC_UNO)
        ' Traced through requestAPDU: the 14-byte 0C B0 command gets 00, the 21-byte 00 88 command
        ' gets 80, and the 8-byte one is unchanged; enviarComandoAPDU sends its command as given.
        ' Field 3 of each log line, cut at "=", is the hex actually sent.
        reader.requestAPDU(lector.idLector, lector.protocolo, "0CB000000997018B8E0494DDC2D9")
        reader.requestAPDU(lector.idLector, lector.protocolo, "00880000107B83815A1369A96A000E4F06021706A2")
        reader.requestAPDU(lector.idLector, lector.protocolo, "0CB0000009970102")
        reader.enviarComandoAPDU(lector.idLector, lector.protocolo, "0CB000000997018B8E0494DDC2D9")
        Dim lineas As String() = File.ReadAllLines(Path.Combine(carpeta, "APDU.txt"))
        Dim enviados = lineas.Skip(lineas.Length - 4).Select(Function(l) l.Split(" "c)(3).Split("="c)(0))
        ' Signed bytes map by two's complement: -1 becomes FF, -128 becomes 80 and 127 stays 7F.
        Assert.Equal(New Byte() {&HFF, &H80, &H7F}, clUtilidades.arraySbyteaByte(New SByte() {-1, -128, 127}))
        Assert.Equal({"0CB000000997018B8E0494DDC2D900", "00880000107B83815A1369A96A000E4F06021706A280", "0CB0000009970102", "0CB000000997018B8E0494DDC2D9"}, enviados)
    End Sub

    <Fact>
    Public Sub ResetYCierre_noDejanConexionesNiVigilancia()
        registrar(ICC_UNO, ICC_DOS)
        Dim reader As New clReader()
        reader.iniciarProcesoGlobal()
        Dim anteriores As ThreadConexion() = clReader.hsListadoTarjetas.Values.SelectMany(Function(c) {c.threadConexionRuptela, c.threadConexionTeltonika}).ToArray()
        ' Two cards with two connections each gives 4 threads.
        Assert.Equal(4, anteriores.Length)
        esperar(Function() anteriores.All(Function(t) t.threadActivo))

        ' Starting again must stop the earlier threads and create new ones.
        reader.iniciarProcesoGlobal()
        Assert.All(anteriores, Sub(t) Assert.False(t.threadActivo))
        Dim nuevas As ThreadConexion() = clReader.hsListadoTarjetas.Values.Select(Function(c) c.threadConexionRuptela).ToArray()
        Assert.Equal(2, nuevas.Length)
        Assert.DoesNotContain(anteriores, Function(t) nuevas.Contains(t))

        reader.detenerProcesoGlobal()
        Assert.All(nuevas, Sub(t) Assert.False(t.threadActivo))
        Assert.False(clReader.procesoComunicacionServerActivo)
        ponerLectores(LECTOR_DOS)
        ' 2.5 s is longer than the loop's 1 s pause, so a loop still running would have dropped
        ' ICC_UNO; the entry staying shows monitoring has stopped.
        Thread.Sleep(2500)
        Assert.True(clReader.hsLectores.ContainsKey(ICC_UNO))
    End Sub

End Class
