Imports System.IO

' Log de texto: cada línea con fecha en pathLogs/<nombre>.txt ("logs", "APDU" o el imei de un equipo)
Public Class SYNEVIALogs

    ''' <summary>
    ''' Public and Shared so every log in the process, tests included, can be sent to another folder
    ''' by assigning it once; the folder is not created here, and a failed append is caught below.
    ''' </summary>
    Public Shared pathLogs As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TachoDirect")
    ''' <summary>
    ''' One lock shared by all instances, so writes to different log files are also serialized.
    ''' </summary>
    Private Shared bloqueo As New Object
    Private nombre As String

    Public Sub New(nombreLog As String)
        nombre = nombreLog
    End Sub

    Public Sub escribir(mensaje As String, porConsola As Boolean)
        Dim linea As String = Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " " & mensaje
        If porConsola Then Console.WriteLine(linea)
        Try
            SyncLock bloqueo
                File.AppendAllText(Path.Combine(pathLogs, nombre & ".txt"), linea & Environment.NewLine)
            End SyncLock
        Catch ex As Exception
            ' A failed write only reaches the console and is never thrown, so logging cannot stop
            ' the caller.
            Console.WriteLine("Error escribiendo log " & nombre & ". err=" & ex.Message)
        End Try
    End Sub

End Class
