Imports System.IO
Imports System.Data.SqlClient
Imports System.Reflection

''' <summary>
''' Login form that checks the typed server and database names against SQL Server, picks the run
''' mode in the shared gModo, and closes with DialogResult OK only after the final connection opens
''' and the fields are saved.
''' </summary>
Public Class frmLogin
    Private pServidoresCargados As Boolean

    ''' <summary>
    ''' Restores the last saved connection fields and puts focus on the first empty one, in
    ''' on-screen order, falling back to the accept button when every field is filled.
    ''' </summary>
    Private Sub frmLogin_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        Try
            My.Settings.Reload()
            Visible = True

            txtServidor.Text = My.Settings.Servidor
            txtBBDDCliente.Text = My.Settings.BBDDCliente
            txtBBDDVacia.Text = My.Settings.BBDDVacia
            chkWindows.Checked = My.Settings.ConexionWindows
            txtUser.Text = My.Settings.Usuario
            txtContraseña.Text = My.Settings.Contraseña
            ' This runs after the user and password are loaded, so a saved Windows-authentication
            ' choice blanks the credentials that were just restored.
            ActualizaCheck()

            If txtServidor.Text = "" Then
                txtServidor.Focus()
            ElseIf txtBBDDCliente.Text = "" Then
                txtBBDDCliente.Focus()
            ElseIf txtBBDDVacia.Text = "" Then
                txtBBDDVacia.Focus()
            ElseIf txtUser.Text = "" Then
                txtUser.Focus()
            ElseIf txtContraseña.Text = "" Then
                txtContraseña.Focus()
            Else
                botAceptar.Focus()
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Validates the fields, checks through master which databases exist, decides gModo from that
    ''' result, and persists the settings only after a connection to the empty-database name
    ''' succeeds.
    ''' </summary>
    Private Sub botAceptar_Click(sender As Object, e As System.EventArgs) Handles botAceptar.Click
        Try
            If txtServidor.Text = "" Then
                MsgBox("Seleccione un Servidor")
                Exit Sub
            End If

            If txtBBDDCliente.Text = "" Then
                MsgBox("Seleccione una Base de Datos de Cliente")
                Exit Sub
            End If

            ' User and password are required only for SQL authentication; with Windows
            ' authentication ActualizaCheck has already emptied and disabled them.
            If chkWindows.Checked = False Then
                If txtUser.Text = "" Then
                    MsgBox("Introduzca un usuario")
                    Exit Sub
                End If

                If txtContraseña.Text = "" Then
                    MsgBox("Introduzca una contraseña")
                    Exit Sub
                End If
            End If

            Dim sCadena As String = Nothing

            ' The first connection targets master so existence can be checked even when neither
            ' named database exists yet.
            If chkWindows.Checked Then
                sCadena = "Data Source=" & txtServidor.Text & ";" _
                    & "Initial Catalog=master;" _
                    & "Trusted_Connection=Yes;"
            Else
                sCadena = "Data Source=" & txtServidor.Text & ";" _
                    & "Initial Catalog=master;" _
                    & "Persist Security Info=True;" _
                    & "User ID=" & txtUser.Text & ";" _
                    & "Password=" & txtContraseña.Text
            End If

            Dim Conexion As New SqlConnection(sCadena)

            Dim EncontradoBBDDCliente As Boolean
            Dim EncontradoBBDDVacia As Boolean

            Conexion.Open()

            Dim Comando As New SqlClient.SqlCommand("SELECT 1 From sys.databases WHERE NAME = @Nombre", Conexion)
            Comando.Parameters.AddWithValue("@Nombre", txtBBDDCliente.Text)
            Dim TempValor As Object = Comando.ExecuteScalar
            ' ExecuteScalar returns Nothing when no row matches, so the flag is True only for an
            ' exact name in sys.databases; for example, an absent client name gives Nothing and
            ' therefore False.
            EncontradoBBDDCliente = (Not TempValor Is Nothing AndAlso CInt(TempValor) = 1)

            Comando = New SqlClient.SqlCommand("SELECT 1 From sys.databases WHERE NAME = @Nombre", Conexion)
            Comando.Parameters.AddWithValue("@Nombre", txtBBDDVacia.Text)
            TempValor = Comando.ExecuteScalar
            EncontradoBBDDVacia = (Not TempValor Is Nothing AndAlso CInt(TempValor) = 1)

            Conexion.Close()

            'Si son la misma se debe configurar MODO GENERACION BBDD
            If txtBBDDCliente.Text = txtBBDDVacia.Text Then
                ' When the two names are equal, only users in one specific Windows domain may
                ' continue, and only into empty-generation mode; anyone else is stopped here.
                If Environment.UserDomainName = "LORNEVAN" Then
                    If MsgBox("¿Desea entrar en modo generación de vacia?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Actualizador") = MsgBoxResult.Yes Then
                        gModo = eModoEjecucion.eModoGeneracionVacia
                    Else
                        Exit Sub
                    End If
                Else
                    MsgBox("La base de datos cliente no puede ser la misma que la base de datos destino")
                    Exit Sub
                End If
            End If

            Dim Conexion2 As SqlConnection = Nothing

            ' The second connection is opened only when the empty database exists, because the
            ' block below reads the TIPO_BBDD parameter from it.
            If EncontradoBBDDVacia Then
                If chkWindows.Checked Then
                    sCadena = "Data Source=" & txtServidor.Text & ";" _
                        & "Initial Catalog=" & txtBBDDVacia.Text & ";" _
                        & "Trusted_Connection=Yes;"
                Else
                    sCadena = "Data Source=" & txtServidor.Text & ";" _
                        & "Initial Catalog=" & txtBBDDVacia.Text & ";" _
                        & "Persist Security Info=True;" _
                        & "User ID=" & txtUser.Text & ";" _
                        & "Password=" & txtContraseña.Text
                End If

                Conexion2 = New SqlConnection(sCadena)
                Conexion2.Open()
            End If

            If EncontradoBBDDVacia And (Not EncontradoBBDDCliente) Then
                'Se comprueba el parámetro 'TIPO_BBDD': con valor 'IC' la BBDD cliente debe existir
                Dim SQL As New SqlCommand("SELECT ISNULL(MAX(Valor),'') FROM LORNEVAN_Configuracion WHERE Parametro = 'TIPO_BBDD'", Conexion2)
                Dim TipoBBDD As String = CStr(SQL.ExecuteScalar)
                SQL.Dispose()
                Conexion2.Close()

                ' The comparison ignores case, so 'ic' also blocks; any other value, including a
                ' missing row, leads to the offer to create the client database.
                If TipoBBDD.ToUpper = "IC" Then
                    MsgBox("La base de datos cliente no existe. Compruebe los datos introducidos")
                    Exit Sub
                Else
                    Conexion = Nothing

                    If MsgBox("La base de datos '" & txtBBDDCliente.Text & "' no existe en el servidor '" & txtServidor.Text & "'." & vbCrLf & vbCrLf &
                          "¿Quiere crear la BBDD '" & txtBBDDCliente.Text & "' a partir de la vacia '" & txtBBDDVacia.Text & "'?" & vbCrLf, MsgBoxStyle.Question +
                         MsgBoxStyle.YesNo, "Crear BBDD Nueva") = MsgBoxResult.Yes Then
                        gModo = eModoEjecucion.eModoCrear
                    Else
                        Exit Sub
                    End If
                End If
            End If
            ' Covers the paths that opened Conexion2 but skipped the block above; a SqlConnection
            ' can be closed more than once without error.
            If Conexion2 IsNot Nothing Then Conexion2.Close()

            ' With the client database present and the empty-database field blank, client mode is
            ' chosen and the client name is copied into that field, so the final connection below
            ' targets the client database.
            If (Not EncontradoBBDDVacia) And EncontradoBBDDCliente Then
                If txtBBDDVacia.Text.Length = 0 Then
                    gModo = eModoEjecucion.eModoCliente
                    txtBBDDVacia.Text = txtBBDDCliente.Text
                End If
            End If

            If Not EncontradoBBDDVacia And Not EncontradoBBDDCliente Then
                MsgBox("Las bases de datos no existen. Compruebe los datos introducidos")
                Exit Sub
            End If

            ' gModo is shared and is not reset when the button is clicked, so a mode set by an
            ' earlier attempt also skips this access test; every other value leads to the update
            ' mode once the client database opens.
            If gModo <> eModoEjecucion.eModoCrear And gModo <> eModoEjecucion.eModoCliente And gModo <> eModoEjecucion.eModoGeneracionVacia Then
                'Se comprueba que se tiene acceso a las 2 Bases de Datos
                Try
                    If chkWindows.Checked Then
                        sCadena = "Data Source=" & txtServidor.Text & ";" _
                            & "Initial Catalog=" & txtBBDDCliente.Text & ";" _
                            & "Trusted_Connection=Yes;"
                    Else
                        sCadena = "Data Source=" & txtServidor.Text & ";" _
                            & "Initial Catalog=" & txtBBDDCliente.Text & ";" _
                            & "Persist Security Info=True;" _
                            & "User ID=" & txtUser.Text & ";" _
                            & "Password=" & txtContraseña.Text
                    End If

                    Conexion = New SqlConnection(sCadena)
                    Conexion.Open()
                    Conexion.Close()

                    'Se continua entrando en modo actualización:
                    gModo = eModoEjecucion.eModoActualizar
                Catch ex As Exception
                    ' Rewrapping the error as a plain Exception sends a login failure raised here
                    ' to the generic handler below instead of the 18456 branch.
                    Throw New Exception(ex.Message)
                End Try
            End If

            ' This final connection targets the empty-database name, which in client mode now
            ' holds the client name.
            If chkWindows.Checked Then
                sCadena = "Data Source=" & txtServidor.Text & ";" _
                    & "Initial Catalog=" & txtBBDDVacia.Text & ";" _
                    & "Trusted_Connection=Yes;"
            Else
                sCadena = "Data Source=" & txtServidor.Text & ";" _
                    & "Initial Catalog=" & txtBBDDVacia.Text & ";" _
                    & "Persist Security Info=True;" _
                    & "User ID=" & txtUser.Text & ";" _
                    & "Password=" & txtContraseña.Text
            End If

            Conexion = New SqlConnection(sCadena)
            Conexion.Open()
            ' Settings are saved only after a successful open, so a failed attempt leaves the
            ' previously saved values untouched; Conecta(False) runs while this connection is
            ' still open.
            If Conexion.State = ConnectionState.Open Then
                My.Settings.Servidor = txtServidor.Text
                My.Settings.BBDDCliente = txtBBDDCliente.Text
                My.Settings.BBDDVacia = txtBBDDVacia.Text
                My.Settings.ConexionWindows = chkWindows.Checked
                My.Settings.Usuario = txtUser.Text
                My.Settings.Contraseña = txtContraseña.Text
                My.Settings.Save()
                Conecta(False)
                Conexion.Close()

                ' The caller reads this DialogResult to know that the login succeeded and gModo is
                ' set.
                DialogResult = System.Windows.Forms.DialogResult.OK
                Me.Close()
            End If
        Catch ex As System.Data.SqlClient.SqlException
            ' Each SqlException raised before the settings are saved is reported here, and the
            ' form stays open for another attempt.
            Select Case ex.Number
                Case 18456  '(usuario o contraseña incorrectos)
                    MsgBox(ex.Message & vbCrLf & "Compruebe el nombre de usuario y/o contraseña introducidos", MsgBoxStyle.Critical, "Conectar")
                Case Else
                    MsgBox(ex.Message)
            End Select
        Catch ex As Exception
            MsgBox(ex.Message)
            Exit Sub
        End Try

    End Sub

    Private Sub chkWindows_CheckedChanged(sender As Object, e As EventArgs) Handles chkWindows.CheckedChanged
        ActualizaCheck()
    End Sub

    ''' <summary>
    ''' Choosing Windows authentication clears and disables the credential boxes; unchecking it only
    ''' re-enables them, so the cleared text must be typed again.
    ''' </summary>
    Private Sub ActualizaCheck()
        Try
            If chkWindows.Checked Then
                txtUser.Text = ""
                txtUser.Enabled = False
                txtContraseña.Text = ""
                txtContraseña.Enabled = False
            Else
                txtUser.Enabled = True
                txtContraseña.Enabled = True
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "frmLogin.ActualizaCheck")
        End Try
    End Sub

End Class
