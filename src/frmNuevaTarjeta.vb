Imports System.IO

Public Class frmNuevaTarjeta
    Private logs As New SYNEVIALogs("logs")
    ''' <summary>
    ''' The identifier received from the caller. It goes into the request without escaping and
    ''' becomes the first field of the saved record.
    ''' </summary>
    Private _icc As String

    Public Sub New(ByVal icc As String)

        ' Llama al diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
        _icc = icc
        Me.MinimizeBox = False
        Me.MaximizeBox = False
    End Sub

    ''' <summary>
    ''' Sends a registration request for _icc to the server entered in the form. If the reply names
    ''' the card and client, it appends one record to frmPrincipal.ficheroTarjetas and closes the
    ''' form.
    ''' </summary>
    Private Sub botGuardarTarjeta_Click(sender As Object, e As EventArgs) Handles botGuardarTarjeta.Click
        Dim nuevaTarjeta As New clUtilidades.strPeticion

        Dim tarjetaRegistrada As String = ""
        Dim parametros As String = ""
        Dim nombreTarjeta As String = ""
        Dim nombreCliente As String = ""
        Dim actualizarTarjeta As Boolean = True

        Try

            If TodosLosCamposCompletos(Me) Then
                ' User-typed values pass through Uri.EscapeDataString so that "&" or "=" inside
                ' them cannot break the key=value pairs.
                parametros = "acc=registrarTarjetaWindows" _
            & "&user=" & Uri.EscapeDataString(txtUser.Text) _
            & "&password=" & Uri.EscapeDataString(txtPassword.Text) _
            & "&numeroTarjetaEmpresa=" & _icc _
            & "&nombreTarjeta=" & Uri.EscapeDataString(txtNombreTarjeta.Text) _
            & "&versionWinscard=" & frmPrincipal.versionWinscard
                Try
                    ' The port is fixed at 8011; only the host comes from the form.
                    nuevaTarjeta = clUtilidades.peticionServer(txtServer.Text, 8011, parametros)
                Catch ex As Exception
                    logs.escribir("Error en nueva tarjeta en peticion para registrarla. ", False)
                    nuevaTarjeta.resultadoPeticion = False
                    nuevaTarjeta.resultado = ""
                End Try
                If nuevaTarjeta.resultadoPeticion Then
                    Dim resp() As String
                    resp = nuevaTarjeta.resultado.Split(";")
                    ' The reply is split on ";" and its second field must be present and
                    ' non-empty. For example, "OK;Card1*ClientA" gives resp(1) = "Card1*ClientA".
                    If nuevaTarjeta.resultado = "" OrElse resp.Length < 2 OrElse resp(1) = "" Then
                        actualizarTarjeta = False
                    End If
                    If actualizarTarjeta Then

                        Dim tarjetaCliente() As String
                        ' "Card1*ClientA" splits into "Card1" and "ClientA". A reply without "*"
                        ' makes index 1 throw, and the outer Catch only logs it.
                        tarjetaCliente = resp(1).Split("*")
                        nombreTarjeta = tarjetaCliente(0)
                        nombreCliente = tarjetaCliente(1)
                        If nuevaTarjeta.resultadoPeticion Then
                            ' The record has six comma-separated fields in this order: icc,
                            ' server, user, password, card name, client name.
                            tarjetaRegistrada = _icc & "," & txtServer.Text & "," & txtUser.Text & "," & txtPassword.Text & "," & nombreTarjeta & "," & nombreCliente
                        End If

                        ' A line break is added only when the file already has content, so each
                        ' record sits on its own line with no blank first line. AppendAllText
                        ' creates the file if it is missing.
                        If File.Exists(frmPrincipal.ficheroTarjetas) AndAlso New FileInfo(frmPrincipal.ficheroTarjetas).Length > 0 Then
                            Call File.AppendAllText(frmPrincipal.ficheroTarjetas, vbCrLf & tarjetaRegistrada)
                        Else
                            Call File.AppendAllText(frmPrincipal.ficheroTarjetas, tarjetaRegistrada)
                        End If
                        Me.Close()

                    Else
                        MsgBox("Tarjeta no registrada. Revise los datos")
                    End If
                Else
                    MsgBox("Error de conexión. Revise los datos")
                End If
            Else
                ' Mostrar un mensaje al usuario indicando que todos los campos deben ser completados
                MessageBox.Show("Por favor, complete todos los campos.")
            End If


        Catch ex As Exception
            logs.escribir("Error en botGuardarTarjeta_Click.err=" & ex.Message, False)
        End Try

    End Sub

    ''' <summary>
    ''' Looks only at the form's direct child controls, so text boxes inside panels or group boxes
    ''' are not checked. Whitespace-only text counts as empty.
    ''' </summary>
    Private Function TodosLosCamposCompletos(ByVal form As Form) As Boolean
        ' Verificar todos los controles TextBox y otros controles

        For Each control As Control In form.Controls
            If TypeOf control Is TextBox Then
                Dim textBox As TextBox = CType(control, TextBox)
                If String.IsNullOrWhiteSpace(textBox.Text) Then
                    Return False
                End If
            ElseIf TypeOf control Is ComboBox Then
                Dim comboBox As ComboBox = CType(control, ComboBox)
                If String.IsNullOrWhiteSpace(comboBox.Text) Then
                    Return False
                End If
            End If
        Next

        Return True
    End Function
End Class
