' A Windows form that loads a DACPAC or ZIP package through the shared gActualizador object and
' then works with it in one of three ways: it scripts the package, deploys it, or builds a deploy
' report against the database named in the connection's Initial Catalog. Carga must run first,
' because it stores the connection, takes the target database name from it and puts the deploy
' options in a property grid. Loading a file fills a second grid with the package's variables, and
' the report worker copies these into the deploy options. While a script or apply run is in
' progress, the form is disabled and a timer polls progress. The updater's EstadoProceso event is
' also passed through currentWorker.ReportProgress to the UI thread, and the completion handlers
' re-enable the form and show the log, script or result.
Imports Renravia.Datos
Imports System.Linq
Imports System.Data.SqlClient

Imports Microsoft.SqlServer.Dac
Imports Microsoft.SqlServer.Dac.Model
Imports System.ComponentModel

Imports System.Collections.Generic

Public Class frmAplicarDacpac
    ''' <summary>
    ''' Set by Carga; its ConnectString also opens the DacServices used for the report.
    ''' </summary>
    Private pCn As DataManager
    ''' <summary>
    ''' Target database for the report, read from Initial Catalog; for example "Server=s;Initial
    ''' Catalog=Ventas" gives "Ventas".
    ''' </summary>
    Private pBD As String
    ''' <summary>
    ''' Written by bwReport_DoWork on the worker thread and read by bwReport_RunWorkerCompleted once
    ''' the worker ends.
    ''' </summary>
    Private pReport As String = ""
    Private pRefrescando As Boolean
    ''' <summary>
    ''' Must run before any menu action, since bwReport_DoWork uses pCn and pBD; propGrid shows the
    ''' object returned by GetDeployOptions so the user can edit it.
    ''' </summary>
    Public Sub Carga(ByRef aCn As DataManager, ByRef aPropietario As Object)
        pCn = aCn
        pBD = New SqlClient.SqlConnectionStringBuilder(pCn.ConnectString).InitialCatalog
        propGrid.SelectedObject = gActualizador.GetDeployOptions
    End Sub
    Private Sub CargaFichero()
        Try
            With FileDialog
                .Title = "Seleccione un fichero DACPAC"
                .Filter = "Ficheros DACPAC|*.dacpac|Ficheros ZIP|*.zip"
                .RestoreDirectory = True

                ' Only a confirmed dialog with an existing file reaches PreparaFichero; a cancel
                ' leaves the updater's state as it was.
                If .ShowDialog() = DialogResult.OK Then
                    If IO.File.Exists(.FileName) Then
                        gActualizador.PreparaFichero(.FileName)
                    End If
                End If
            End With
        Catch e As Exception
            MsgBox(e.Message, MsgBoxStyle.OkOnly, "CargaFichero")
        End Try
    End Sub
    Private Sub mnu_ScriptFichero_Click(sender As Object, e As EventArgs) Handles mnu_ScriptFichero.Click
        Try
            ' The whole form is disabled so no second operation can start while bwLoad runs;
            ' tmrRun polls progress until completion.
            Me.Enabled = False
            tmrRun.Enabled = True
            bwLoad.RunWorkerAsync()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "mnu_ScriptFichero_Click")
        End Try
    End Sub

    Private Sub mnu_CargarFichero_Click(sender As Object, e As EventArgs) Handles mnu_CargarFichero.Click
        Try
            CargaFichero()
            ' If an earlier package is loaded and the dialog is cancelled, DacPacFile is still
            ' set, so the view is reset and shown again for that package.
            If Not gActualizador.DacPacFile Is Nothing Then
                txtLog.Text = ""
                txtScript.Text = ""
                txtScript.BackColor = Color.White

                ' bwReport_DoWork casts this adapter back to a Dictionary(Of String, String)
                ' through GetPropertyOwner, so the grid must keep holding this adapter type.
                pgVar.SelectedObject = New DictionaryPropertyGridAdapter(gActualizador.DacPacVariables)

                With txtLog
                    .Text &= "Cargado " & gActualizador.DacPacName & "-" & gActualizador.DacPacVersion.ToString & vbCrLf
                    ' The options-file line is only logged when a non-empty path was read.
                    If Not gActualizador.DacPacOptionsFile Is Nothing AndAlso gActualizador.DacPacOptionsFile.Length > 0 Then
                        .Text &= "Leidas opciones desde " & gActualizador.DacPacOptionsFile & vbCrLf
                    End If
                End With
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "mnu_CargarFichero_Click")
        End Try
    End Sub
    ''' <summary>
    ''' Passes True, whereas bwApply passes False; the handler lives only for this run and is
    ''' removed in Finally, so repeated runs do not stack subscriptions.
    ''' </summary>
    Private Sub bwLoad_DoWork(sender As Object, e As DoWorkEventArgs) Handles bwLoad.DoWork
        Try
            AddHandler gActualizador.EstadoProceso, AddressOf gActualizador_EstadoProgreso
            currentWorker = bwLoad
            gActualizador.AplicarDacPac(gActualizador.DacPacFile, True)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "bwApply_DoWork")
        Finally
            currentWorker = Nothing
            RemoveHandler gActualizador.EstadoProceso, AddressOf gActualizador_EstadoProgreso
        End Try
    End Sub
    Private Sub bwApply_DoWork(sender As Object, e As DoWorkEventArgs) Handles bwApply.DoWork
        Try
            ' currentWorker is set before subscribing, so any progress event finds a worker to
            ' report through.
            currentWorker = bwApply
            AddHandler gActualizador.EstadoProceso, AddressOf gActualizador_EstadoProgreso
            gActualizador.AplicarDacPac(gActualizador.DacPacFile, False)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "bwApply_DoWork")
        Finally
            currentWorker = Nothing
            RemoveHandler gActualizador.EstadoProceso, AddressOf gActualizador_EstadoProgreso
        End Try

    End Sub
    ''' <summary>
    ''' The worker now running, shared by both DoWork paths and read by the event forwarder; it is
    ''' Nothing between runs.
    ''' </summary>
    Private currentWorker As System.ComponentModel.BackgroundWorker
    Private Sub gActualizador_EstadoProgreso(mensaje As String, progreso As Integer)
        ' ReportProgress raises ProgressChanged on the UI thread, and it throws
        ' InvalidOperationException unless the worker has WorkerReportsProgress set.
        currentWorker.ReportProgress(progreso, mensaje)
    End Sub
    Private Sub bwLoad_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles bwLoad.ProgressChanged
        Try
            ' A value outside the bar's Minimum..Maximum range throws ArgumentOutOfRangeException,
            ' which the Catch below shows.
            progBar.Value = e.ProgressPercentage

            ' Only string states are displayed, and each message replaces the script box text.
            If Not e.UserState Is Nothing AndAlso TypeOf e.UserState Is String Then
                txtScript.Text = e.UserState.ToString
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "bwLoad_ProgressChanged")
        End Try
    End Sub
    Private Sub bwLoad_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bwLoad.RunWorkerCompleted
        Try
            Me.Enabled = True
            ' After a script run the updater's log and generated script replace the streamed
            ' progress messages.
            txtLog.Text = gActualizador.DacPacLog
            txtScript.Text = gActualizador.DacPacScript
            tmrRun.Enabled = False
            progBar.Value = 0
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "bwLoad_RunWorkerCompleted")
        End Try
    End Sub
    Private Sub mnu_AplicarFichero_Click(sender As Object, e As EventArgs) Handles mnu_AplicarFichero.Click
        Try
            ' With no package loaded, the menu does nothing and the form stays enabled.
            If gActualizador.DacPacFile Is Nothing Then Return
            Me.Enabled = False
            tmrRun.Enabled = True
            bwApply.RunWorkerAsync()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "mnu_AplicarFichero_Click")
        End Try
    End Sub

    Private Sub bwApply_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles bwApply.ProgressChanged
        Try
            progBar.Value = e.ProgressPercentage

            If Not e.UserState Is Nothing AndAlso TypeOf e.UserState Is String Then
                txtScript.Text = e.UserState.ToString
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "bwApply_ProgressChanged")
        End Try
    End Sub

    Private Sub bwApply_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bwApply.RunWorkerCompleted
        Try
            Me.Enabled = True
            ' The script box turns green when DacPacResult is True and red otherwise, and then
            ' shows the deploy log.
            If gActualizador.DacPacResult Then
                txtScript.BackColor = Color.LightGreen
            Else
                txtScript.BackColor = Color.IndianRed
            End If
            tmrRun.Enabled = False
            txtScript.Text = gActualizador.DacPacLog
            progBar.Value = 0
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "bwApply_RunWorkerCompleted")
        End Try
    End Sub
    Private Sub mnu_Report_Click(sender As Object, e As EventArgs) Handles mnu_Report.Click
        Try
            If gActualizador.DacPacFile Is Nothing Then Return
            Me.Enabled = False
            bwReport.RunWorkerAsync()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "mnu_Report_Click")
        End Try
    End Sub
    ''' <summary>
    ''' Builds the report without calling AplicarDacPac: it loads the package into memory, replaces
    ''' the option variables with the grid's values and forces TreatVerificationErrorsAsWarnings to
    ''' True only for this call.
    ''' </summary>
    Private Sub bwReport_DoWork(sender As Object, e As DoWorkEventArgs) Handles bwReport.DoWork
        Dim lDacServices As DacServices = Nothing
        ' Stays Nothing if a failure happens before the options are read, so Finally does not
        ' write a default False over the user's setting.
        Dim lPrevious As Boolean? = Nothing
        Try
            Using package As DacPackage = DacPackage.Load(gActualizador.DacPacFile, DacSchemaModelStorageType.Memory)
                lDacServices = New DacServices(pCn.ConnectString)

                Dim lOptions = gActualizador.GetDeployOptions()
                lPrevious = lOptions.TreatVerificationErrorsAsWarnings
                Dim lDic As Dictionary(Of String, String) = DirectCast(DirectCast(pgVar.SelectedObject, DictionaryPropertyGridAdapter).GetPropertyOwner(Nothing), Dictionary(Of String, String))
                ' Cleared first because Add on the variables dictionary throws when a key is
                ' already present.
                lOptions.SqlCommandVariableValues.Clear()
                For Each iKVP As KeyValuePair(Of String, String) In lDic
                    lOptions.SqlCommandVariableValues.Add(iKVP.Key, iKVP.Value)
                Next
                lOptions.TreatVerificationErrorsAsWarnings = True
                ' On failure pReport is cleared below, so RunWorkerCompleted shows no report.
                pReport = lDacServices.GenerateDeployReport(package, pBD, lOptions)
            End Using
        Catch ex As Exception
            pReport = ""
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "bwApply_DoWork")
        Finally
            If lPrevious.HasValue Then
                ' Puts the saved setting back whether or not the report succeeded.
                gActualizador.GetDeployOptions.TreatVerificationErrorsAsWarnings = CBool(lPrevious)
            End If
        End Try

    End Sub

    Private Sub bwReport_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles bwReport.ProgressChanged
        Try
            progBar.Value = e.ProgressPercentage

            If Not e.UserState Is Nothing AndAlso TypeOf e.UserState Is String Then
                txtScript.Text = e.UserState.ToString
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "bwReport_ProgressChanged")
        End Try
    End Sub

    ''' <summary>
    ''' No timer is used for the report; after a failure pReport is empty, so the script box is
    ''' cleared.
    ''' </summary>
    Private Sub bwReport_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles bwReport.RunWorkerCompleted
        Try
            Me.Enabled = True
            txtScript.Text = pReport
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "bwReport_RunWorkerCompleted")
        End Try
    End Sub
    Private Sub tmrRun_Tick(sender As Object, e As EventArgs) Handles tmrRun.Tick
        Try
            ' Polls DacPacProgress alongside the event-driven updates; the same range rule as in
            ' the ProgressChanged handlers applies.
            progBar.Value = gActualizador.DacPacProgress
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "tmrRun_Tick")
        End Try
    End Sub
End Class
