Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.IO

Public Class clUtilidades

    ''' <summary>
    ''' Reads the string two characters at a time as base-16 pairs, so "0AFF" becomes {&amp;H0A,
    ''' &amp;HFF}. An odd length makes the final Substring run past the end and throw.
    ''' </summary>
    Public Shared Function ConvertHexStringToByteArray(hexString As String) As Byte()

        Dim numberChars As Integer = hexString.Length
        ' The array size is half the character count, so the 4 characters of "0AFF" give indexes 0
        ' and 1.
        Dim bytes As Byte() = New Byte(numberChars \ 2 - 1) {}
        For i As Integer = 0 To numberChars - 1 Step 2
            bytes(i \ 2) = Convert.ToByte(hexString.Substring(i, 2), 16)
        Next
        Return bytes
    End Function

    Public Shared Function BytesToHexString(bytes As Byte()) As String
        ' BitConverter.ToString produces uppercase pairs joined by dashes, such as "0A-FF".
        ' Removing the dashes gives "0AFF", the format that ConvertHexStringToByteArray reads
        ' back.
        Return BitConverter.ToString(bytes).Replace("-", "")
    End Function

    ''' <summary>
    ''' Formatting a signed byte with "X2" uses its two's complement bit pattern, so -1 gives "FF"
    ''' and 10 gives "0A".
    ''' </summary>
    Public Shared Function SBytesToHexString(bytes As SByte()) As String
        ' Si quieres mantener el formato hexadecimal sin los guiones
        Dim hexString As String = ""
        For Each b As SByte In bytes
            hexString += b.ToString("X2")
        Next
        Return hexString
    End Function

    ''' <summary>
    ''' Maps each SByte to the Byte with the same bit pattern, so -1 becomes 255, -128 becomes 128,
    ''' and 0 to 127 are unchanged.
    ''' </summary>
    Public Shared Function arraySbyteaByte(sbyteArray As SByte()) As Byte()
        Dim byteArray As Byte()

        Try
            Dim bytesConvertidos As Byte() = New Byte(sbyteArray.Length - 1) {}

            For i As Integer = 0 To sbyteArray.Length - 1
                ' The And widens the value to Integer and keeps only the low 8 bits, so a negative
                ' input such as -1 becomes 255 before CByte and CByte cannot overflow.
                bytesConvertidos(i) = CByte(sbyteArray(i) And &HFF)
            Next

            byteArray = bytesConvertidos

        Catch ex As Exception
            ' Errors are not rethrown; they are only reported through the log event.
            actualizarLogsPantalla("Error en arraySbyteaByte. err=" & ex.Message, False)
        End Try


        Return byteArray
    End Function


    ''' <summary>
    ''' Convert.ToSByte with base 16 reads "80" to "FF" as negative two's complement values, so "FF"
    ''' gives -1 and "80" gives -128. It is the inverse of SBytesToHexString.
    ''' </summary>
    Public Shared Function HexStringToSbyteArray(hexString As String) As SByte()
        Dim numberChars As Integer = hexString.Length
        Dim sbyteArray As SByte() = New SByte(numberChars \ 2 - 1) {}
        For i As Integer = 0 To numberChars - 1 Step 2
            sbyteArray(i \ 2) = Convert.ToSByte(hexString.Substring(i, 2), 16)
        Next
        Return sbyteArray
    End Function


    Public Delegate Sub actualizarLogsPantallaDelegado(ByVal mensaje As String, ByVal porPantalla As Boolean)

    ''' <summary>
    ''' Logging is routed through this shared event. When nothing has subscribed, RaiseEvent does
    ''' nothing and the message is dropped.
    ''' </summary>
    Public Shared Event evtActualizarLogsPantalla As actualizarLogsPantallaDelegado

    ''' <summary>
    ''' Only raises the event. How porPantalla is used is left to the handlers.
    ''' </summary>
    Public Shared Sub actualizarLogsPantalla(ByVal mensaje As String, ByVal porPantalla As Boolean)
        RaiseEvent evtActualizarLogsPantalla(mensaje, porPantalla)
    End Sub

    Public Structure conexionTarjeta
        Dim icc As String
        Dim idLector As IntPtr
        Dim nombreLector As String
        Dim server As String
        Dim user As String
        Dim password As String
        Dim nombreTarjeta As String
        Dim nombreCliente As String
        Dim tarjetaConectadaUSB As Boolean
        Dim threadConexionRuptela As ThreadConexion
        Dim threadConexionTeltonika As ThreadConexion

    End Structure

    Public Structure respuestaServer
        Dim acc As String
        Dim payload As String
        Dim resultado As Boolean
        Dim imei As String
        Dim responderServer As Boolean
    End Structure

    ''' <summary>
    ''' When resultadoPeticion is False, resultado holds an error message instead of a response, so
    ''' callers must check the flag before using the text.
    ''' </summary>
    Public Structure strPeticion
        Dim resultadoPeticion As Boolean
        Dim resultado As String
    End Structure

    ''' <summary>
    ''' Performs a blocking GET and returns the whole body as text. A WebException becomes a False
    ''' result. The request is created before the Try, so a malformed URL throws to the caller.
    ''' </summary>
    Public Shared Function peticionHttp(url As String) As clUtilidades.strPeticion
        Dim respuesta As New clUtilidades.strPeticion
        respuesta.resultadoPeticion = False
        respuesta.resultado = ""
        ' Crear una solicitud HTTP GET
        Dim request As HttpWebRequest = DirectCast(WebRequest.Create(url), HttpWebRequest)
        request.Method = "GET"

        Try
            ' Obtener la respuesta
            Dim response As HttpWebResponse = DirectCast(request.GetResponse(), HttpWebResponse)
            Using reader As New StreamReader(response.GetResponseStream())
                Dim responseData As String = reader.ReadToEnd()
                respuesta.resultado = responseData
                respuesta.resultadoPeticion = True
            End Using
        Catch ex As WebException
            respuesta.resultadoPeticion = False
            respuesta.resultado = ex.Message
            If ex.Response IsNot Nothing Then
                Dim errorResponse As HttpWebResponse = DirectCast(ex.Response, HttpWebResponse)
                ' When the server answered with an error status, that status code is appended
                ' after the exception message.
                respuesta.resultado &= " . statusCode=" & errorResponse.StatusCode
                ' Closes the error response so its connection is released.
                errorResponse.Close()
            End If
        Finally
            ' Assigning to the function name in Finally sets the returned value on both the
            ' success path and the WebException path.
            peticionHttp = respuesta
        End Try

    End Function


    ''' <summary>
    ''' Opens a TCP connection and sends one length-prefixed frame from transformarCadena. The reply
    ''' is read back as ASCII text, and only argument and socket errors are turned into a False
    ''' result.
    ''' </summary>
    Public Shared Function peticionServer(server As String, puerto As Integer, parametros As String) As clUtilidades.strPeticion
        Dim salida As New strPeticion
        salida.resultado = ""
        salida.resultadoPeticion = False
        Try
            ' cliente de socket

            Using client As New TcpClient(server, puerto)
                ' Timeouts are in milliseconds, so 10000 is 10 seconds. A Read that times out
                ' raises an IOException, which is not one of the caught types and reaches the
                ' caller.
                client.SendTimeout = 10000
                client.ReceiveTimeout = 10000
                Dim data As Byte() = clUtilidades.transformarCadena(parametros)
                ' mensaje en bytes para enviar

                ' The GetStream returns the NetworkStream.
                Dim stream As NetworkStream = client.GetStream()

                ' enviar los datos al server
                stream.Write(data, 0, data.Length)

                ' espera por la respuesta
                Dim data2 As Byte() = New [Byte](256) {}

                ' almacenar la respuesta en una cadena
                Dim responseData As [String] = [String].Empty
                ' The first Read blocks until data arrives. After that, the loop reads only while
                ' bytes are already waiting, so the reply ends at the first moment the socket has
                ' nothing buffered.
                Dim numbytes As Int32 = stream.Read(data2, 0, data2.Length)
                responseData = Encoding.ASCII.GetString(data2, 0, numbytes)
                Do While stream.DataAvailable
                    numbytes = stream.Read(data2, 0, data2.Length)
                    responseData &= Encoding.ASCII.GetString(data2, 0, numbytes)
                Loop

                salida.resultadoPeticion = True
                salida.resultado = responseData
            End Using
        Catch e As ArgumentNullException
            salida.resultado = e.Message
            salida.resultadoPeticion = False
            Console.WriteLine("ArgumentNullException: {0}", e)
        Catch e As SocketException
            Console.WriteLine("SocketException: {0}", e)
            salida.resultado = e.Message
            salida.resultadoPeticion = False
        Finally
            peticionServer = salida
        End Try

    End Function

    Public Function procesarPeticionServer()

    End Function
    ''' <summary>
    ''' Builds a frame made of a 4-byte big-endian length followed by the UTF-8 text. "abc" becomes
    ''' 00 00 00 03 61 62 63. The length counts bytes, not characters, so "ñ" gives a prefix of 00
    ''' 00 00 02. Any error returns Nothing.
    ''' </summary>
    Public Shared Function transformarCadena(cadena As String) As Byte()
        Dim resp As Byte() = Nothing
        Try
            Dim textoParaEnviarBytes As Byte() = Encoding.UTF8.GetBytes(cadena)
            Dim lengthBytes As Byte() = BitConverter.GetBytes(textoParaEnviarBytes.Length)
            ' BitConverter follows machine byte order; reversing on little-endian machines puts
            ' the length in big-endian order.
            If BitConverter.IsLittleEndian Then
                Array.Reverse(lengthBytes)
            End If
            resp = lengthBytes.Concat(textoParaEnviarBytes).ToArray()
        Catch ex As Exception
            resp = Nothing
        Finally
            transformarCadena = resp
        End Try

    End Function


    ''' <summary>
    ''' Keeps only the last tamanioMegas megabytes of the file. If the file cannot be opened or is
    ''' already small enough, it is left unchanged.
    ''' </summary>
    Public Shared Function recortarFichero(fichero As String, tamanioMegas As Integer) As Boolean
        Dim fichero1 As FileStream = Nothing
        ' 1048576 bytes is one megabyte, so 2 gives 2097152. A value of 2048 or more overflows
        ' Integer here, before the Try.
        Dim tamanioEnBytes As Integer = 1048576 * tamanioMegas

        Try
            Try
                ' Open the file.
                fichero1 = File.Open(fichero, FileMode.Open)
            Catch ex As Exception
                fichero1 = Nothing
            End Try

            ' recortar fichero
            If (fichero1 IsNot Nothing) AndAlso (fichero1.Length > tamanioEnBytes) Then
                ' situarnos en la posicion desde donde empezar a copiar
                fichero1.Seek(-tamanioEnBytes, System.IO.SeekOrigin.End)

                ' copiar a un array los datos que deseamos, los X ultimos kilos
                Dim buffer As Byte() = New Byte(tamanioEnBytes - 1) {}
                ' The tail must be copied into memory first, because reopening with Truncate
                ' empties the file.
                fichero1.Read(buffer, 0, tamanioEnBytes)

                ' cerrar fichero
                fichero1.Close()

                ' abrir el fichero en modo truncate, esto dejara el fichero vacio
                ' aunque se mantienen los atributos (fecha creación, permisos, etc) 
                ' si se desean eliminar vale hacer el delete, pero no es la opcion elegida
                fichero1 = File.Open(fichero, FileMode.Truncate)

                ' escribir los kilos obtenidos antes en el fichero, si se deseaba añadir
                ' al comienzo del fichero se debe cerrar y volver a abrir el fichero en modo create
                If fichero1 IsNot Nothing Then
                    ' The saved tail is written from the start, so a 5 MB file trimmed with
                    ' tamanioMegas = 2 ends up holding its last 2 MB.
                    fichero1.Write(buffer, 0, tamanioEnBytes)
                    fichero1.Close()
                End If
            End If
            fichero1?.Close() 'si no se ha recortado sigue abierto y bloquea el fichero de logs
        Catch e As Exception
        End Try
        Return True

    End Function

End Class
