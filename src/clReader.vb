Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading

' Lectores de tarjetas de empresa sobre la API PC/SC de winscard.dll, y el proceso que las conecta con los servidores
Public Class clReader

    ''' <summary>
    ''' One card sitting in one reader. idLector is the PC/SC card handle and is set to IntPtr.Zero
    ''' when a reconnection fails; CardIcc is the raw EF_ICC response, status word included, and
    ''' serves as the key in hsLectores.
    ''' </summary>
    Public Class Lector
        Public nombreLector As String
        Public Atr As String
        Public protocolo As Integer '1 = T0, 2 = T1
        Public CardIcc As String
        Public idLector As IntPtr
        Public nombreTarjetaEmpresa As String
    End Class

    ''' <summary>
    ''' Same layout as the PC/SC request header: two 4-byte fields, which is why enviarComandoAPDU
    ''' sets cbPciLength to 8.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure SCARD_IO_REQUEST
        Public dwProtocol As UInteger
        Public cbPciLength As UInteger
    End Structure

    <DllImport("winscard.dll")>
    Private Shared Function SCardEstablishContext(dwScope As UInteger, pvReserved1 As IntPtr, pvReserved2 As IntPtr, ByRef phContext As IntPtr) As Integer
    End Function

    <DllImport("winscard.dll", CharSet:=CharSet.Ansi)>
    Private Shared Function SCardListReadersA(hContext As IntPtr, mszGroups As String, mszReaders As Byte(), ByRef pcchReaders As UInteger) As Integer
    End Function

    <DllImport("winscard.dll", CharSet:=CharSet.Ansi)>
    Private Shared Function SCardConnectA(hContext As IntPtr, szReader As String, dwShareMode As UInteger, dwPreferredProtocols As UInteger, ByRef phCard As IntPtr, ByRef pdwActiveProtocol As UInteger) As Integer
    End Function

    <DllImport("winscard.dll")>
    Private Shared Function SCardDisconnect(hCard As IntPtr, dwDisposition As UInteger) As Integer
    End Function

    <DllImport("winscard.dll")>
    Private Shared Function SCardStatusA(hCard As IntPtr, szReaderName As IntPtr, ByRef pcchReaderLen As UInteger, ByRef pdwState As UInteger, ByRef pdwProtocol As UInteger, pbAtr As Byte(), ByRef pcbAtrLen As UInteger) As Integer
    End Function

    <DllImport("winscard.dll")>
    Private Shared Function SCardTransmit(hCard As IntPtr, ByRef pioSendPci As SCARD_IO_REQUEST, pbSendBuffer As Byte(), cbSendLength As UInteger, pioRecvPci As IntPtr, pbRecvBuffer As Byte(), ByRef pcbRecvLength As UInteger) As Integer
    End Function

    Private Const SCARD_SHARE_SHARED As UInteger = 2
    Private Const SCARD_LEAVE_CARD As UInteger = 0
    Private Const SCARD_RESET_CARD As UInteger = 1

    ''' <summary>
    ''' Neither dictionary is edited in place: each change builds a new instance and swaps the
    ''' reference, so code already looping over the old one is not disturbed.
    ''' </summary>
    Public Shared hsLectores As New Dictionary(Of String, Lector) 'Tarjetas en un lector, por icc
    Public Shared hsListadoTarjetas As New Dictionary(Of String, clUtilidades.conexionTarjeta) 'Tarjetas registradas, por icc
    ''' <summary>
    ''' Values are PC/SC protocol masks (1 = T0, 2 = T1). conectarLector reconnects with
    ''' PROTOCOLO_GENERAL only, and copies PROTOCOLO_BASE into it when a download starts.
    ''' </summary>
    Public Shared PROTOCOLO_BASE As Integer = 2
    Public Shared PROTOCOLO_GENERAL As Integer = 2
    Public Shared loopLectorActivo As Boolean = False
    ''' <summary>
    ''' When true, vigilarLectores opens server connections for cards that appear;
    ''' detenerProcesoComunicaciones clears it.
    ''' </summary>
    Public Shared procesoComunicacionServerActivo As Boolean = False
    ''' <summary>
    ''' Created lazily by the first listarLectores and reused by every connect, so leerTarjeta and
    ''' conectarLector need a reader listing to have run first.
    ''' </summary>
    Private Shared contexto As IntPtr = IntPtr.Zero
    Private Shared hiloLoop As Thread
    ''' <summary>
    ''' Guards both dictionaries. SyncLock is reentrant on the same thread, so the nested locking in
    ''' cargarFicheroTarjetas and actualizarHashTarjetasHashLectores does not deadlock.
    ''' </summary>
    Private Shared bloqueo As New Object
    Private logsAPDU As New SYNEVIALogs("APDU")

    Public Event evtActualizarListaTarjetas()

    ''' <summary>
    ''' Rebuilds the reader map from scratch. Each held handle is released without resetting the
    ''' card, then every listed reader is connected again, and readers whose connect fails are left
    ''' out. Entries are keyed by ICC, so a later reader with the same ICC replaces an earlier one;
    ''' an empty ICC from a failed read counts as the same key.
    ''' </summary>
    Public Sub cargarLectores()
        SyncLock bloqueo
            For Each lector As Lector In hsLectores.Values
                SCardDisconnect(lector.idLector, SCARD_LEAVE_CARD)
            Next
            Dim lectores As New Dictionary(Of String, Lector)
            For Each nombre As String In listarLectores()
                Dim lector As Lector = leerTarjeta(nombre)
                If lector IsNot Nothing Then lectores(lector.CardIcc) = lector
            Next
            hsLectores = lectores
        End SyncLock
    End Sub

    ''' <summary>
    ''' Uses the usual two-call pattern: the first call, with no buffer, returns the needed length,
    ''' and the second fills a list of NUL-separated names with a NUL at the end. Splitting and
    ''' dropping empty entries turns "A\0B\0\0" into {"A","B"}. An error on the first call returns
    ''' an empty list.
    ''' </summary>
    Private Function listarLectores() As List(Of String)
        If contexto = IntPtr.Zero Then SCardEstablishContext(0, IntPtr.Zero, IntPtr.Zero, contexto)
        Dim longitud As UInteger = 0
        If SCardListReadersA(contexto, Nothing, Nothing, longitud) <> 0 Then Return New List(Of String)
        Dim nombres(longitud - 1) As Byte
        SCardListReadersA(contexto, Nothing, nombres, longitud)
        Return Text.Encoding.Default.GetString(nombres).Split(ChrW(0)).Where(Function(n) n <> "").ToList()
    End Function

    ' Conecta con la tarjeta del lector y lee su ATR y su ICC (EF_ICC con el status word)
    Private Function leerTarjeta(nombreLector As String) As Lector
        Dim lector As New Lector With {.nombreLector = nombreLector}
        Dim protocolo As UInteger
        If SCardConnectA(contexto, nombreLector, SCARD_SHARE_SHARED, 3, lector.idLector, protocolo) <> 0 Then Return Nothing '3 = T0 o T1
        lector.protocolo = protocolo
        lector.Atr = getATR(lector.idLector)
        ' The response to this first command is discarded. Only the next response becomes CardIcc,
        ' and it is "" if the transmit fails.
        enviarComandoAPDU(lector.idLector, lector.protocolo, "00A4020C020002")
        lector.CardIcc = enviarComandoAPDU(lector.idLector, lector.protocolo, "00B0000019")
        Return lector
    End Function

    ' Vuelve a conectar la tarjeta del lector. Al inicio de una descarga el protocolo general pasa a ser el base
    Public Sub conectarLector(nombreLector As String, inicioDescarga As Boolean)
        SyncLock bloqueo
            If inicioDescarga Then PROTOCOLO_GENERAL = PROTOCOLO_BASE
            Dim lector As Lector = hsLectores.Values.FirstOrDefault(Function(l) l.nombreLector = nombreLector)
            If lector Is Nothing Then Return
            SCardDisconnect(lector.idLector, SCARD_RESET_CARD)
            Dim protocolo As UInteger
            If SCardConnectA(contexto, nombreLector, SCARD_SHARE_SHARED, PROTOCOLO_GENERAL, lector.idLector, protocolo) = 0 Then
                lector.protocolo = protocolo
                lector.Atr = getATR(lector.idLector)
            Else
                lector.idLector = IntPtr.Zero
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' The 36-byte buffer is sized for a full ATR. SCardStatus writes the real length back into
    ''' longitud, and only that many bytes are converted to hex. Any error returns "", which
    ''' revisarLectores treats as a removed card.
    ''' </summary>
    Public Function getATR(idLector As IntPtr) As String
        Dim atr(35) As Byte
        Dim longitud As UInteger = atr.Length
        Dim longitudNombre, estado, protocolo As UInteger
        If SCardStatusA(idLector, IntPtr.Zero, longitudNombre, estado, protocolo, atr, longitud) <> 0 Then Return ""
        Return clUtilidades.BytesToHexString(atr.Take(longitud).ToArray())
    End Function

    ' Comando que llega del servidor Ruptela: algunos APDUs llevan un byte extra al final
    Public Function requestAPDU(idLector As IntPtr, protocolo As Integer, comando As String) As String
        Dim bytes As Byte() = clUtilidades.ConvertHexStringToByteArray(comando)
        If bytes.Length > 2 Then
            If bytes(0) = &HC AndAlso bytes(1) = &HB0 AndAlso bytes.Length = 14 Then
                bytes = bytes.Concat({CByte(&H0)}).ToArray()
            ElseIf bytes(0) = &HC AndAlso bytes(1) = &HD2 AndAlso (bytes.Length = 59 OrElse bytes.Length = 15) Then
                bytes = bytes.Concat({CByte(&H0)}).ToArray()
            ElseIf bytes(0) = &H0 AndAlso bytes(1) = &H88 AndAlso bytes.Length = 21 Then
                bytes = bytes.Concat({CByte(&H80)}).ToArray()
            End If
        End If
        Return enviarComandoAPDU(idLector, protocolo, clUtilidades.BytesToHexString(bytes))
    End Function

    ' Envía el comando tal cual; devuelve "" si la tarjeta no responde
    Public Function enviarComandoAPDU(idLector As IntPtr, protocolo As Integer, comando As String) As String
        Dim envio As Byte() = clUtilidades.ConvertHexStringToByteArray(comando)
        ' The protocol sent here must match the handle's active protocol, which is why callers
        ' pass Lector.protocolo.
        Dim pci As New SCARD_IO_REQUEST With {.dwProtocol = protocolo, .cbPciLength = 8}
        Dim respuesta(1023) As Byte
        Dim longitud As UInteger = respuesta.Length
        Dim resultado As String = ""
        ' longitud goes in as the 1024-byte buffer size and comes back as the length received,
        ' status word included. No receive header is requested.
        If SCardTransmit(idLector, pci, envio, envio.Length, IntPtr.Zero, respuesta, longitud) = 0 Then
            resultado = clUtilidades.BytesToHexString(respuesta.Take(longitud).ToArray())
        End If
        ' Every exchange is logged, failed ones too with an empty result, in the form
        ' "Protocolo=N. CMD=>RESP".
        logsAPDU.escribir("Protocolo=" & protocolo & ". " & comando & "=>" & resultado, False)
        Return resultado
    End Function

    ''' <summary>
    ''' Each line is icc,server,user,password,nombreTarjeta,nombreCliente. Lines with fewer than six
    ''' fields are skipped and extra fields are ignored, so no field can contain a comma. A card
    ''' that stays in the file keeps its running connection threads; cards that dropped out have
    ''' their connections closed before the new map is swapped in. With duplicate ICCs the last line
    ''' wins.
    ''' </summary>
    Public Shared Sub cargarFicheroTarjetas()
        SyncLock bloqueo
            Dim tarjetas As New Dictionary(Of String, clUtilidades.conexionTarjeta)
            For Each linea As String In File.ReadAllLines(frmPrincipal.ficheroTarjetas)
                Dim campos() As String = linea.Split(","c)
                If campos.Length < 6 Then Continue For
                Dim conexion As New clUtilidades.conexionTarjeta With {.icc = campos(0), .server = campos(1), .user = campos(2), .password = campos(3), .nombreTarjeta = campos(4), .nombreCliente = campos(5)}
                If hsListadoTarjetas.ContainsKey(conexion.icc) Then
                    conexion.threadConexionRuptela = hsListadoTarjetas(conexion.icc).threadConexionRuptela
                    conexion.threadConexionTeltonika = hsListadoTarjetas(conexion.icc).threadConexionTeltonika
                End If
                tarjetas(conexion.icc) = conexion
            Next
            For Each icc As String In hsListadoTarjetas.Keys.Except(tarjetas.Keys).ToList()
                cerrarConexionesTarjeta(icc)
            Next
            hsListadoTarjetas = tarjetas
            actualizarHashTarjetasHashLectores()
        End SyncLock
    End Sub

    ''' <summary>
    ''' For each registered card, records whether its ICC is in a reader right now, plus that
    ''' reader's name and handle (Nothing and IntPtr.Zero when absent), and copies the card name
    ''' into the Lector for display.
    ''' </summary>
    Public Shared Sub actualizarHashTarjetasHashLectores()
        SyncLock bloqueo
            For Each icc As String In hsListadoTarjetas.Keys.ToList()
                Dim conexion As clUtilidades.conexionTarjeta = hsListadoTarjetas(icc)
                Dim lector As Lector = Nothing
                conexion.tarjetaConectadaUSB = hsLectores.TryGetValue(icc, lector)
                conexion.nombreLector = lector?.nombreLector
                conexion.idLector = If(lector Is Nothing, IntPtr.Zero, lector.idLector)
                If lector IsNot Nothing Then lector.nombreTarjetaEmpresa = conexion.nombreTarjeta
                cambiarTarjeta(conexion)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' The order matters. Stopping first ends the old loop and its connections. Readers are loaded
    ''' before the card file so the two can be matched. The flag is set before the thread starts, or
    ''' vigilarLectores would exit at once.
    ''' </summary>
    Public Sub iniciarProcesoGlobal()
        detenerProcesoGlobal()
        cargarLectores()
        cargarFicheroTarjetas()
        loopLectorActivo = True
        iniciarProcesoComunicaciones()
        hiloLoop = New Thread(AddressOf vigilarLectores) With {.IsBackground = True}
        hiloLoop.Start()
    End Sub

    Public Sub detenerProcesoGlobal()
        loopLectorActivo = False
        ' Waits in 50 ms slices instead of one long Join, so the UI thread keeps pumping messages.
        ' Connections are closed only after the loop has ended, so it cannot reopen them.
        Do While hiloLoop IsNot Nothing AndAlso Not hiloLoop.Join(50)
            Application.DoEvents() 'el loop puede estar esperando a que la pantalla se actualice
        Loop
        detenerProcesoComunicaciones()
    End Sub

    ' Una conexión con Ruptela y otra con Teltonika por cada tarjeta registrada que está en un lector
    Public Sub iniciarProcesoComunicaciones()
        ' Only cards in a reader with no Ruptela thread get new connections: 8011 for Ruptela and
        ' 8012 for Teltonika. Both threads are created and cleared together, so calling this again
        ' does nothing for cards already connected.
        SyncLock bloqueo
            procesoComunicacionServerActivo = True
            For Each icc As String In hsListadoTarjetas.Keys.ToList()
                Dim conexion As clUtilidades.conexionTarjeta = hsListadoTarjetas(icc)
                If conexion.tarjetaConectadaUSB AndAlso conexion.threadConexionRuptela Is Nothing Then
                    conexion.threadConexionRuptela = iniciarConexion(conexion, 8011)
                    conexion.threadConexionTeltonika = iniciarConexion(conexion, 8012)
                    cambiarTarjeta(conexion)
                End If
            Next
        End SyncLock
    End Sub

    Private Function iniciarConexion(conexion As clUtilidades.conexionTarjeta, puerto As Integer) As ThreadConexion
        Dim threadConexion As New ThreadConexion(conexion, puerto, Me)
        ' A background thread does not keep the process alive. Only the ThreadConexion object is
        ' kept, and it is what is later used to close the connection.
        Dim hilo As New Thread(AddressOf threadConexion.run) With {.IsBackground = True}
        hilo.Start()
        Return threadConexion
    End Function

    Public Shared Sub detenerProcesoComunicaciones()
        SyncLock bloqueo
            ' Cleared before closing so vigilarLectores does not start the connections again.
            procesoComunicacionServerActivo = False
            For Each icc As String In hsListadoTarjetas.Keys.ToList()
                cerrarConexionesTarjeta(icc)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' The caller must hold bloqueo and icc must be a key of hsListadoTarjetas, or the lookup
    ''' throws KeyNotFoundException.
    ''' </summary>
    Private Shared Sub cerrarConexionesTarjeta(icc As String)
        Dim conexion As clUtilidades.conexionTarjeta = hsListadoTarjetas(icc)
        conexion.threadConexionRuptela?.cerrarConexion()
        conexion.threadConexionTeltonika?.cerrarConexion()
        conexion.threadConexionRuptela = Nothing
        conexion.threadConexionTeltonika = Nothing
        cambiarTarjeta(conexion)
    End Sub

    ' Cambia una tarjeta en una copia de la lista, para que la pantalla pueda recorrerla mientras tanto
    Private Shared Sub cambiarTarjeta(conexion As clUtilidades.conexionTarjeta)
        ' The stored object is usually already this same conexion, so the visible effect is a
        ' fresh dictionary instance.
        Dim tarjetas As New Dictionary(Of String, clUtilidades.conexionTarjeta)(hsListadoTarjetas)
        tarjetas(conexion.icc) = conexion
        hsListadoTarjetas = tarjetas
    End Sub

    ' Vigila los lectores: pide los datos de las tarjetas nuevas y avisa a la pantalla de los cambios
    Private Sub vigilarLectores()
        ' Starts with every card present at launch, so unregistered cards that were already
        ' inserted are also offered for registration.
        Dim nuevas As List(Of String) = hsLectores.Keys.ToList()
        Dim estado As String = ""
        Do While loopLectorActivo
            estado = avisarCambios(estado)
            For Each icc As String In nuevas
                If Not hsListadoTarjetas.ContainsKey(icc) Then
                    ' Modal on this background thread; the loop waits until the dialog closes,
                    ' then reloads the file to pick up what the dialog saved.
                    Using frm As New frmNuevaTarjeta(icc)
                        frm.ShowDialog()
                    End Using
                    cargarFicheroTarjetas()
                End If
                If procesoComunicacionServerActivo Then iniciarProcesoComunicaciones()
                estado = avisarCambios(estado)
            Next
            ' Cards are checked once per second, so removals and insertions are noticed within
            ' about a second.
            Thread.Sleep(1000)
            nuevas = revisarLectores()
        Loop
    End Sub

    ' Avisa a la pantalla si han cambiado las tarjetas, los lectores o el estado de las conexiones
    Private Function avisarCambios(estado As String) As String
        ' Builds a fingerprint from the reader count and, for each registered card, its ICC,
        ' whether it is in a reader, and both server-connected flags (empty when there is no
        ' thread). For example, one reader holding card A with only Ruptela connected gives
        ' "1ATrueTrueFalse". The starting state is "", so the first call always raises the event.
        Dim estadoActual As String = hsLectores.Count & String.Concat(hsListadoTarjetas.Select(Function(t) t.Key & hsLectores.ContainsKey(t.Key) & t.Value.threadConexionRuptela?.serverConectado & t.Value.threadConexionTeltonika?.serverConectado))
        If estadoActual <> estado Then RaiseEvent evtActualizarListaTarjetas()
        Return estadoActual
    End Function

    ' Quita las tarjetas retiradas, sin enviar APDUs a las que están en uso, y lee las que se han puesto
    Private Function revisarLectores() As List(Of String)
        ' Works on a copy of hsLectores. Only nonzero handles are checked, and an empty ATR means
        ' the card was removed. Readers missing from the copy, including any just emptied, are
        ' read again, and the ICCs found there are returned to vigilarLectores for the
        ' registration prompt.
        Dim nuevas As New List(Of String)
        SyncLock bloqueo
            Dim lectores As New Dictionary(Of String, Lector)(hsLectores)
            For Each lector As Lector In hsLectores.Values
                If lector.idLector <> IntPtr.Zero AndAlso getATR(lector.idLector) = "" Then
                    SCardDisconnect(lector.idLector, SCARD_LEAVE_CARD)
                    lectores.Remove(lector.CardIcc)
                    If hsListadoTarjetas.ContainsKey(lector.CardIcc) Then cerrarConexionesTarjeta(lector.CardIcc)
                End If
            Next
            For Each nombre As String In listarLectores().Except(lectores.Values.Select(Function(l) l.nombreLector)).ToList()
                Dim lector As Lector = leerTarjeta(nombre)
                If lector IsNot Nothing Then
                    lectores(lector.CardIcc) = lector
                    nuevas.Add(lector.CardIcc)
                End If
            Next
            hsLectores = lectores
            actualizarHashTarjetasHashLectores()
        End SyncLock
        Return nuevas
    End Function

End Class
