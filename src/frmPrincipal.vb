Imports System.Data.SqlTypes
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports SmartcardLibrary

Public Class frmPrincipal
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Path of the card list file inside the log directory. The form creates it empty if it is
    ''' missing, borrarTarjetaLocal rewrites it, and clReader.cargarFicheroTarjetas reads it back.
    ''' </summary>
    Public Shared ficheroTarjetas As String = SYNEVIALogs.pathLogs + "/tarjetas.txt"
    ''' <summary>
    ''' Starts as "Microsoft". At load it is replaced by the CompanyName from the version info of
    ''' winscard.dll in System32, or by "error" if reading that info throws. It is Shared, so other
    ''' classes can read it without a form instance.
    ''' </summary>
    Public Shared versionWinscard As String = "Microsoft"
    Private logs As New SYNEVIALogs("logs")
    ''' <summary>
    ''' A second log channel, kept apart from the general log, for the formatted APDU strings that
    ''' Button1_Click writes.
    ''' </summary>
    Private logsAPDU As New SYNEVIALogs("APDU")

    ''' <summary>
    ''' Replaced by a new clReader in cargarForm before any handler is attached. The instance
    ''' created here is only used if a member runs before Load.
    ''' </summary>
    Private objReader As New clReader()
    ''' <summary>
    ''' Filled by DisplayVersion with the running assembly version. CheckForUpdates reads the
    ''' assembly version itself instead of this field.
    ''' </summary>
    Public Shared version As Version
    ''' <summary>
    ''' Assigned on the splash thread by ShowSplashScreen and closed from cargarForm through Invoke.
    ''' </summary>
    Dim splash As splashScreen
    Public Sub New()
        ' El primer texto que permite llamar a Windows Forms Diseñador.
        InitializeComponent()
    End Sub


    ''' <summary>
    ''' Entry point for evtActualizarListaTarjetas. When called off the UI thread, it marshals
    ''' actualizarListaTarjetas to the grid's thread. Invoke is synchronous, so the thread that
    ''' raised the event waits until the grid refresh finishes.
    ''' </summary>
    Public Sub actualizarListaTarjetasDesdeThread()
        Try
            If dgTarjetas.InvokeRequired Then
                dgTarjetas.Invoke(Sub()
                                      actualizarListaTarjetas()
                                  End Sub)
            Else
                actualizarListaTarjetas()
            End If

        Catch ex As Exception
            logs.escribir("Error en actualizarListaTarjetasDesdeThread frmPrincipal. err=" & ex.Message, False)
        End Try

    End Sub

    ''' <summary>
    ''' Syncs dgTarjetas with clReader.hsListadoTarjetas, matching rows by ICC. A matched row gets
    ''' its USB reader and server-status cells refreshed. An unmatched card gets a new row. Rows are
    ''' never removed here; borrarTarjetaLocal clears the grid before calling this.
    ''' </summary>
    Public Sub actualizarListaTarjetas()

        Try
            ' Refreshes the shared card and reader hashes first, so both the status count and the
            ' loop below see current data.
            clReader.actualizarHashTarjetasHashLectores()
            ' The count shown is the number of entries in hsLectores, not in hsListadoTarjetas.
            lbStatus.Text = "Tarjetas detectadas: " & clReader.hsLectores.Count

            ' Sacamos todas las tarjetas en el hash de tarjetas y las mostramos con los lectores que tiene conectados
            For Each itemTarjeta As KeyValuePair(Of String, clUtilidades.conexionTarjeta) In clReader.hsListadoTarjetas
                Dim icc As String = itemTarjeta.Key
                Dim conexion As clUtilidades.conexionTarjeta = itemTarjeta.Value

                ' Veo si está en la tabla
                Dim encontrado As Boolean

                ' Linear scan of every grid row for each card, so the cost grows with cards times
                ' rows.
                For Each row As DataGridViewRow In dgTarjetas.Rows
                    ' Reset for every row. It stays True only because Exit For leaves the loop
                    ' right after a match.
                    encontrado = False
                    ' Verifica si la celda no es nula
                    If row.Cells("clmIcc").Value IsNot Nothing Then
                        ' Both sides are compared as Object here, so Visual Basic resolves this at
                        ' run time as a late-bound comparison.
                        If row.Cells("clmIcc").Value = icc Then
                            encontrado = True

                            ' The USB column holds the reader name while the card is connected by
                            ' USB, and is blank otherwise.
                            If conexion.tarjetaConectadaUSB Then
                                row.Cells("clmConectadaUSB").Value = conexion.nombreLector
                            Else
                                row.Cells("clmConectadaUSB").Value = ""
                            End If

                            ' A connection thread that is Nothing counts as not connected, and the
                            ' cell shows the unchecked icon. The Teltonika check below follows the
                            ' same rule.
                            If conexion.threadConexionRuptela IsNot Nothing AndAlso conexion.threadConexionRuptela.serverConectado Then
                                row.Cells("clmConectadaServerR").Value = My.Resources.checked
                            Else
                                row.Cells("clmConectadaServerR").Value = My.Resources.unchecked
                            End If

                            If conexion.threadConexionTeltonika IsNot Nothing AndAlso conexion.threadConexionTeltonika.serverConectado Then
                                row.Cells("clmConectadaServerT").Value = My.Resources.checked
                            Else
                                row.Cells("clmConectadaServerT").Value = My.Resources.unchecked
                            End If
                            Exit For
                        End If
                    End If

                Next
                ' New rows receive only ICC, server, names and the USB column. The two server icon
                ' cells stay unset until a later refresh finds the row through the matched branch.
                If encontrado = False Then
                    'Hay que meterla la tarjeta y los lectores,sólo se da si creamos un fichero de tarjetas
                    'manualmente fuera del programa
                    Dim indiceFila As Integer = dgTarjetas.Rows.Add()
                    Dim rowNueva As DataGridViewRow = dgTarjetas.Rows(indiceFila)
                    rowNueva.Cells("clmIcc").Value = icc
                    rowNueva.Cells("clmServer").Value = conexion.server
                    rowNueva.Cells("clmNombreTarjeta").Value = conexion.nombreTarjeta
                    rowNueva.Cells("clmNombreCliente").Value = conexion.nombreCliente
                    If conexion.tarjetaConectadaUSB Then
                        rowNueva.Cells("clmConectadaUSB").Value = conexion.nombreLector
                    Else
                        rowNueva.Cells("clmConectadaUSB").Value = ""
                    End If
                End If
            Next
        Catch ex As Exception
            logs.escribir("Error en actualizarListaTarjetas frmPrincipal. err=" & ex.Message, False)
        End Try

    End Sub

    ' Callback para mostrar los mensajes de log en pantalla
    Public Sub logsReader(mensaje As String, porPantalla As Boolean)
        ' Handler for clUtilidades.evtActualizarLogsPantalla. Every message goes to the log file,
        ' but only those flagged porPantalla are added to lsLog.
        Try

            If porPantalla Then
                If lsLog.InvokeRequired Then
                    ' Two separate Invoke calls: the first appends the line, the second scrolls so
                    ' the new last item is visible. On this cross-thread path the line is prefixed
                    ' with Date.Now and "-". The same-thread path below adds the message without a
                    ' timestamp.
                    lsLog.Invoke(Sub()
                                     lsLog.Items.Add(Date.Now & "-" & mensaje)
                                 End Sub)
                    lsLog.Invoke(Sub()
                                     ' Desplaza hacia abajo para mostrar el último elemento
                                     lsLog.TopIndex = lsLog.Items.Count - 1
                                 End Sub)

                Else
                    lsLog.Items.Add(mensaje)
                    ' Desplaza hacia abajo para mostrar el último elemento
                    lsLog.TopIndex = lsLog.Items.Count - 1
                End If
            End If

            logs.escribir(mensaje, False)
        Catch ex As Exception
            logs.escribir("Error en logsReader. err=" & ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on its own thread. ShowDialog blocks that thread and pumps its messages until
    ''' cargarForm closes the splash through Invoke.
    ''' </summary>
    Private Sub ShowSplashScreen()
        splash = New splashScreen()
        splash.ShowDialog()
    End Sub


    ''' <summary>
    ''' Load sequence. The update check comes first, and if it returns True the method returns at
    ''' once without starting the reader process. Otherwise it reads the winscard.dll vendor, shows
    ''' the splash, prepares the log folder and card file, builds the reader, wires events, starts
    ''' the process and sizes the columns.
    ''' </summary>
    Private Sub cargarForm(sender As Object, e As EventArgs) Handles Me.Load
        If (CheckForUpdates() = True) Then
            Return
        End If

        Dim dllPath As String = "C:\Windows\System32\winscard.dll"
        Console.WriteLine("Información de WINSCARD.DLL en System32:")
        ' Fills the Shared versionWinscard so it is set before clReader starts its work further
        ' down.
        versionWinscard = GetDllVersion(dllPath)

        ' Inicia el thread para el formulario de splash
        Dim splashThread As New Threading.Thread(New Threading.ThreadStart(AddressOf ShowSplashScreen))
        ' Started before the slow setup steps, so the splash stays visible while they run.
        splashThread.Start()

        clUtilidades.recortarFichero(SYNEVIALogs.pathLogs + "/logs.txt", 20)

        'Pon la version de la app
        DisplayVersion()


        Dim nombreDirectorio As String
        nombreDirectorio = SYNEVIALogs.pathLogs

        ' Creates the log directory when it is missing. The card file below lives in this
        ' directory, so this step must come before it.
        If Not Directory.Exists(nombreDirectorio) Then
            Directory.CreateDirectory(nombreDirectorio)
            Console.WriteLine("Carpeta creada exitosamente en: " + nombreDirectorio)
        Else
            Console.WriteLine("La carpeta ya existe en: " + nombreDirectorio)
        End If

        ' Verifica si el archivo existe
        lbStatus.Text = ""
        ' An empty Using block on a new StreamWriter creates a zero-length file, so later reads of
        ' the card file find it present.
        If Not File.Exists(ficheroTarjetas) Then
            ' El archivo no existe, entonces lo creamos
            Using writer As StreamWriter = New StreamWriter(ficheroTarjetas)
                ' Cerramos el archivo
            End Using
        End If

        ' A fresh reader. Its events are wired just below, before iniciarProcesoGlobal, so no list
        ' update raised during startup is missed.
        objReader = New clReader()

        'Load una vez cargado el formulario, inicia el proceso
        AddHandler clUtilidades.evtActualizarLogsPantalla, AddressOf logsReader
        AddHandler objReader.evtActualizarListaTarjetas, AddressOf actualizarListaTarjetasDesdeThread
        AddHandler dgTarjetas.CellClick, AddressOf clickDG
        ' Starts the reader process before the button text is set, because establecerEstadoBoton
        ' reads clReader.procesoComunicacionServerActivo.
        objReader.iniciarProcesoGlobal()
        establecerEstadoBoton()
        ' Throws when the ratio list and the column count disagree. Nothing in this handler
        ' catches that exception.
        AdjustColumnWidths()
        ' Una vez cargado, cierra el Splash
        splash.Invoke(New Action(Sub() splash.Close()))
    End Sub

    Private Sub DisplayVersion()
        version = Assembly.GetExecutingAssembly().GetName().Version
        Me.Text = Me.Text + String.Format("- Versión {0}", version)
    End Sub

    ''' <summary>
    ''' Reacts only to clicks in the clmBorrar column. RowIndex -1 is the header row and is ignored.
    ''' Deletion happens only after the user answers Yes.
    ''' </summary>
    Private Sub clickDG(sender As Object, e As DataGridViewCellEventArgs)
        If e.ColumnIndex = dgTarjetas.Columns("clmBorrar").Index AndAlso e.RowIndex <> -1 Then
            Dim result As DialogResult = MessageBox.Show("Borramos tarjeta " + dgTarjetas.Rows(e.RowIndex).Cells("clmNombreTarjeta").Value.ToString() + "?", "Borrar tarjeta", MessageBoxButtons.YesNo)

            If result = DialogResult.Yes Then
                borrarTarjetaLocal(dgTarjetas.Rows(e.RowIndex).Cells("clmIcc").Value.ToString())
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes the card from the card file. It reads every line, keeps only lines with at least one
    ''' comma whose first field is not the ICC, then deletes the file and writes the kept lines
    ''' back. Every line for that ICC is dropped, duplicates included. A line with no comma, such as
    ''' an empty one, splits into one field and is dropped as well.
    ''' </summary>
    Private Sub borrarTarjetaLocal(icc As String)
        Try
            Dim lineas As New List(Of String)()

            If File.Exists(ficheroTarjetas) Then
                ' Abrir el archivo de texto
                Using reader As StreamReader = New StreamReader(ficheroTarjetas)
                    ' Leer cada línea del archivo
                    While Not reader.EndOfStream
                        Dim linea As String = reader.ReadLine()

                        ' Hacer algo con cada línea (por ejemplo, imprimir en la consola)
                        Dim campos() As String = linea.Split(","c)
                        ' This check alone decides whether lines without a comma survive: with
                        ' Count = 1 they are never added to lineas.
                        If (campos.Count > 1) Then
                            If (campos(0) <> icc) Then
                                lineas.Add(linea)
                            End If
                        End If


                        Console.WriteLine(linea)
                    End While
                End Using

                ' Ahora, borramos el archivo para ponerlo sin la linea anterior
                File.Delete(ficheroTarjetas)

                ' Abrir el archivo de texto para escritura
                Using writer As StreamWriter = New StreamWriter(ficheroTarjetas)
                    ' Escribir cada línea en el archivo
                    For Each linea In lineas
                        writer.WriteLine(linea)
                    Next
                End Using
                ' The grid is cleared, then rebuilt from fresh data. Readers are reloaded, the
                ' rewritten file is reread, and actualizarListaTarjetas adds every remaining card
                ' back through its not-found branch.
                dgTarjetas.Rows.Clear()
                objReader.cargarLectores()
                clReader.cargarFicheroTarjetas()
                actualizarListaTarjetas()
            Else
                Console.WriteLine("El archivo no existe.")
            End If
        Catch ex As Exception
            logs.escribir("Error en frmPrincipal.borrarTarjetaLocal. err=" & ex.Message, False)
        End Try

    End Sub

    ''' <summary>
    ''' Stops the reader process when the form closes. Any exception is logged so closing continues.
    ''' </summary>
    Private Sub cerrarForm(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed

        Try
            objReader.detenerProcesoGlobal()
        Catch ex As Exception
            logs.escribir("Error en frmPrincipal.cerrarForm. err=" & ex.Message, False)
        End Try

    End Sub

    ''' <summary>
    ''' Toggles server communication based on the Shared flag. Stopping is a Shared call on
    ''' clReader, while starting goes through the instance. The button text is refreshed afterwards.
    ''' </summary>
    Private Sub botProceso_Click(sender As Object, e As EventArgs) Handles botProceso.Click

        Try
            If (clReader.procesoComunicacionServerActivo = True) Then
                clReader.detenerProcesoComunicaciones()
            Else
                objReader.iniciarProcesoComunicaciones()
            End If

            establecerEstadoBoton()
        Catch ex As Exception
            logs.escribir("Error en frmPrincipal.botProceso_Click. err=" & ex.Message, False)
        End Try

    End Sub

    ''' <summary>
    ''' "Disconnect" while communication is active, "Connect" otherwise.
    ''' </summary>
    Public Sub establecerEstadoBoton()
        Try
            If (clReader.procesoComunicacionServerActivo = True) Then
                botProceso.Text = "Disconnect"
            Else
                botProceso.Text = "Connect"
            End If
        Catch ex As Exception
            logs.escribir("Err en frmPrincipal.establecerEstadoBoton.err=" + ex.Message, False)
        End Try

    End Sub

    ''' <summary>
    ''' Returns True as soon as the user accepts the update, even if the save dialog is cancelled or
    ''' the download fails. That return value makes cargarForm skip startup. A download or parse
    ''' error shows a message and returns False, so the program starts normally.
    ''' </summary>
    Private Function CheckForUpdates() As Boolean

        Dim forzarReinstalacion As Boolean = False
        Try
            ' URL del JSON en el servidor
            Dim jsonUrl As String = "https://updates.example/taco/tachoDirectVersion.json"

            ' Descargar el JSON
            Dim webClient As New WebClient()
            Dim json As String = webClient.DownloadString(jsonUrl)

            ' Parsear el JSON
            Dim jsonObj As JObject = JObject.Parse(json)
            ' The JSON must have "version" and "url" keys. A missing key gives Nothing, the
            ' ToString call then throws, and the Catch below shows the error.
            Dim latestVersion As String = jsonObj("version").ToString()
            Dim downloadUrl As String = jsonObj("url").ToString()

            ' Comparar la versión actual con la del servidor
            Dim currentVersion As Version = Assembly.GetExecutingAssembly().GetName().Version
            Dim newVersion As New Version(latestVersion)

            If newVersion > currentVersion Then
                ' Notificar al usuario de la actualización
                Dim result As DialogResult = MessageBox.Show("Hay una nueva versión disponible. ¿Deseas actualizar ahora?", "Actualización Disponible", MessageBoxButtons.YesNo)

                If result = DialogResult.Yes Then
                    ' Mostrar un cuadro de diálogo para guardar el archivo descargado
                    forzarReinstalacion = True
                    Using saveFileDialog As New SaveFileDialog()
                        saveFileDialog.Filter = "Archivos MSI (*.msi)|*.msi"
                        saveFileDialog.Title = "Guardar instalador como"
                        saveFileDialog.FileName = "setupTachoDirect.msi" ' Nombre por defecto

                        ' When the dialog is not confirmed, nothing is downloaded, but
                        ' forzarReinstalacion is already True.
                        If saveFileDialog.ShowDialog() = DialogResult.OK Then
                            ' Ruta donde se guardará el archivo descargado
                            Dim installerPath As String = saveFileDialog.FileName

                            ' Iniciar la descarga
                            UpdateApplication(downloadUrl, installerPath)
                        End If
                    End Using
                End If
            End If

        Catch ex As Exception
            MessageBox.Show("Error al comprobar las actualizaciones: " & ex.Message)
        End Try
        Return forzarReinstalacion
    End Function

    ''' <summary>
    ''' Downloads the installer first, so the file exists before the installed version is removed.
    ''' It then runs a quiet msiexec uninstall and waits for it, starts a quiet install of the
    ''' downloaded MSI without waiting, and ends the process.
    ''' </summary>
    Private Sub UpdateApplication(ByVal downloadUrl As String, installerPath As String)
        Try
            ' Descargar el instalador
            Dim webClient As New WebClient()
            webClient.DownloadFile(downloadUrl, installerPath)

            ' Desinstalar la versión actual
            Dim productCode As String = "{ProductCode}"
            ' WaitForExit makes the uninstall finish before the install starts, so the two msiexec
            ' runs do not overlap.
            Dim uninstallProcess As Process = Process.Start("msiexec", $"/x {productCode} /quiet")
            uninstallProcess.WaitForExit()

            ' Instalar la nueva versión
            Process.Start("msiexec", $"/i ""{installerPath}"" /quiet")

            ' Cerrar la aplicación actual
            Environment.Exit(0)

        Catch ex As Exception
            MessageBox.Show("Error al descargar la actualización: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sets each column's width as a share of the grid's client width, never below that column's
    ''' MinimumWidth. With a client width of 800, columns 1 and 2 get 200 each and column 4 gets
    ''' 160. Column 0, with ratio 0, falls back to its MinimumWidth.
    ''' </summary>
    Private Sub AdjustColumnWidths()
        Dim columnRatios As New List(Of Double) From {0, 0.25, 0.25, 0.15, 0.2, 0.05, 0.05, 0.05}  ' Porcentajes de ancho

        ' The eight ratios must match the grid's column count one to one.
        If columnRatios.Count <> dgTarjetas.ColumnCount Then
            Throw New Exception("El número de porcentajes no coincide con el número de columnas.")
        End If

        For i As Integer = 0 To dgTarjetas.ColumnCount - 1
            dgTarjetas.Columns(i).Width = Math.Max(CInt(dgTarjetas.ClientSize.Width * columnRatios(i)), dgTarjetas.Columns(i).MinimumWidth)
        Next
    End Sub

    ''' <summary>
    ''' Returns the file's CompanyName, "Microsoft" when the file does not exist, or "error" when
    ''' reading it throws. The Finally assigns the function result on every path. The local version
    ''' hides the Shared field of the same name.
    ''' </summary>
    Private Function GetDllVersion(dllPath As String) As String

        Dim version As String = "Microsoft"
        Try
            If File.Exists(dllPath) Then
                version = FileVersionInfo.GetVersionInfo(dllPath).CompanyName
            End If
        Catch ex As Exception
            version = "error"
            logs.escribir("Error detectando dlls winscard", False)
        Finally
            GetDllVersion = version
        End Try

    End Function

    ''' <summary>
    ''' Calls iniciarProcesoGlobal on the current reader again, without stopping it first.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        objReader.iniciarProcesoGlobal()
    End Sub

    ''' <summary>
    ''' Manual test routine. It formats a fixed list of hex commands and logs them, then sends a
    ''' second fixed list to one reader chosen by a fixed key. Nothing returned from the card is
    ''' used here.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click


        Dim apduPrueba() As String = {
            "00A4020C020002", 'ResSelect: 610A
            "00B0000009", 'Read binary (9 bytes): 02FFDFFFFFFFFFFF210290
            "00A4040C06FF544143484F", 'ResSelect: 61279000
            "0022C1B60A8308000E4F06021706A2", 'Resp Manage SE OK: 9000
            "0022C1B60A83082C53202027FFFF01", 'Resp Manage SE OK: 9000
            "0022C1B60A8308FD45432000FFFF01", 'Resp Manage SE OK: 9000
            "002A00AEC25979A7F7E623CD5946A14A3A1028D6735D21778741B830682AB2457B73E277AB02B02593898F0015DBD5D0D4F1BD4853C403B6E1E5F185C6D8C61ECA27581FCD1FB4237F6736B1EA456EA9509007190F6F3FFE38B268A03F417B850F3CC4B5541D344ACCA6B893E1C18C14A9B24F1FBF902DA6E9BD9200026F29B112ADD5F99EABF603E1D3A980F9E6A25F191AF89C664540BFCEF6DE0F31E190F0473D58459781C0DA289C36A9DA3EA935AC5A4542A0B327DFFDBB4459176F84759ED37C46D67BD6", 'Resp PSO CDS Auth: 9950
            "0022C1B60A83082C53202027FFFF01", 'Resp Manage SE OK: 9000
            "002A00AEC2A5CEC4288E596C67550331AAD90747B34938490850D98A2C7A2C443AE2C837C97E88F4AE48310018FA7A809188EE125876544C2E37214626FEE93095FAEC6EA7ED7842D176918B6203774156BAF564F97760896A0ABD03974700F7E6192FB94954F665BFECE6DC32B907A1565D27E0B6D0EA5EF22963C3BF87C9C9CB31835F42572A245F99103AEEA420F1F3A8DC2373F316AC56C1BC8631AD239AB59E622F15E5A8D3F7968DE9150C1C2807252DD2A2023999E00E0C176BCD485D4A31FB6E349463", 'Resp PSO CDS Auth: 9950
            "0022C1B60A8308000E4F06021706A2", 'Resp Manage SE OK: 9000
            "00880000107B83815A1369A96A000E4F06021706A2", 'Resp Internal Aunth: 00000000
            "6180", 'ResReset: 61809000
            "0084000008", 'ResGetChallenge: 83XXXXXXXXXXXXXXXX00KEN00
            "0082000080422621EFF6490DF8A14D863945317F4ADD1B66E61EB3E565CF1B3A3C171181409473DF4E3CC7DAC8C5BEAFC6C9E6311C656286F6F337CF1A554AABE181C010A1E327DA3E9308BF3AEA93B17FFDDC6D8FD074A57665C6C20CA6E327A156601DE127F94F28FDCBC0603F8EAFEAD5C2C102DDA8F1CFCBE90A78D83AAD75FDF59B03", 'Resp. External Auth: 9000
            "00A4020C020520", 'Resp Select 0520 EF ID Tarj: 9000
            "0CB000000997018B8E0494DDC2D9", 'Resp Secure Read Binary: 97018B8E049FDA53AC8EFA329000
            "6194", 'ResReset: 61949000
            "00A4020C020501", 'Resp Select 0501 EF CardCertificate: 9000
            "0CB00003099701028E046F874EE2", 'Resp Secure Read Binary: 97018B8E04CF6CD3299000
            "610A"}

        For Each datatosend As String In apduPrueba
            Dim arrayBytes As Byte() = clUtilidades.ConvertHexStringToByteArray(datatosend)
            ' Commands of two bytes or fewer are logged unchanged.
            If arrayBytes.Length > 2 Then
                Dim magicByte As Byte? = Nothing

                ' Apdus que llevan un extra al final por ejemplo:
                '00B00000090C, 'Read Binary
                If arrayBytes(0) = &HC AndAlso arrayBytes(1) = &HB0 AndAlso arrayBytes.Length = 14 Then
                    magicByte = &H0
                ElseIf arrayBytes(0) = &HC AndAlso arrayBytes(1) = &HD2 AndAlso (arrayBytes.Length = 59 OrElse arrayBytes.Length = 15) Then
                    magicByte = &H0
                ElseIf arrayBytes(0) = &H0 AndAlso arrayBytes(1) = &H88 AndAlso arrayBytes.Length = 21 Then
                    magicByte = &H80
                End If
                If magicByte.HasValue Then
                    ' Visual Basic array bounds are upper indices, so new_array has Length + 1
                    ' elements, and the last slot is free for the extra byte.
                    Dim new_array(arrayBytes.Length) As Byte
                    Array.Copy(arrayBytes, new_array, arrayBytes.Length)
                    new_array(arrayBytes.Length) = magicByte.Value
                    arrayBytes = new_array
                End If
            End If
            Dim datainBinarytoSend As String = clUtilidades.BytesToHexString(arrayBytes)


            logsAPDU.escribir("DESPUES de formateo magico datatosend=" & datainBinarytoSend, False)
        Next


        ' A new local reader that hides the form's objReader. The lookup on the next line uses the
        ' Shared hsLectores table, so it sees the readers loaded by the running process.
        Dim objReader As New clReader()
        Dim lector As clReader.Lector = clReader.hsLectores("000004541E0721043865395F303620202038455300563878059000")
        objReader.getATR(lector.idLector)


        Dim apduTest As String() = {
                    "B4144B26E9D7F0",
                    "BF00492AEB",
                    "B6144B26E9F8F0",
                    "A200492AEB",
                    "F9144D26ED28A4B0A1B2DF",
                    "E2144D26ED28A3BCB0BEDF",
                    "D492C88ED357FAF5E285DF35646E407D62F1A115A6A746FE565C9B3A28FE14B6FDD3497ED9E294EDCA91CE78B68CE4F4DBE75FD81FAC47608456C1C13C",
                    "BE34492AEB",
                    "9732492AAB3E7CDEDEABCDAE143A81AA4DBDBBEEDB7DAFDC34A80B0C69B75EC30218AC324FBE20C93F7F06BEDD8F5D20AA8C7C1C118A22D1CB71D9682402DC59BF81C9DFB0",
                    "B492088EE757FAF5E285DF35646E417D61",
                    "B036492AAEABB371A3FEEAB95BAE5588CAF3E1B80EDB7305E338FA6989DD91CEA8E368F2A82440F8917963AF97558B33FD7363DD390AF8D5EF5FA76D1BC2B2EC904DABA346FB25455489"
                }

        For Each item As String In apduTest
            ' Each string is sent as-is with the reader's stored protocol, in list order.
            objReader.requestAPDU(lector.idLector, lector.protocolo, item)

        Next

    End Sub


End Class
