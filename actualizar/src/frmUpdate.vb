Imports System.IO
Imports System.Net
Imports System.Data.SQLite
''' <summary>
''' Form that drives one update run: Load consumes the request, checks the server, reads the version
''' info and starts an asynchronous download, whose completion handler unpacks the package, launches
''' it and ends the application.
''' </summary>
Public Class frmUpdate

    ' Archivo con datos
    Private dataFile As String

    ' Objeto descarga
    Private WithEvents Descarga As New WebClient

    ' Zip descargado
    Dim NOMBRE_DEL_ZIP As String = "update.zip"

    Private Sub frmUpdate_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        StatusLabel.Text = ""
        VersionLabel.Text = ""

        If File.Exists(StartupFilePath) Then
            LeerSolicitud()
        Else
            ' Application.Exit only queues shutdown, so the Exit Sub that follows is what stops
            ' the rest of Load from running.
            Application.Exit()

            Exit Sub
        End If
        ' The request is deleted as soon as it is read, so each request is acted on at most once,
        ' even when a later step exits.
        Eliminar(StartupFilePath)

        If Trim(solicitud.tipo) = "" Then
            Me.Hide()
            Application.Exit()

            Exit Sub
        End If
        Me.Show()

        If (solicitud.tipo = "app") Then

            mainPath = "apps/"
            dataFile = "downloadapps.xml"

            StatusLabel.Text = "App: " & solicitud.version

            datosDescarga = "upgradeversion.xml"
        Else

            Application.Exit()
            Exit Sub
        End If

        If Not VerificarConexion() Then

            Application.Exit()

            Exit Sub
        End If

        LeerXML()
        Application.DoEvents()

        VersionLabel.Text = "New update Available " & infoUpdate.product &
            vbNewLine & "Version: " & infoUpdate.lastversion
        StatusLabel.Text = infoUpdate.product

        Try
            ProgressBar.Show()

            ' DownloadFileAsync returns at once, so this Try only catches errors raised while
            ' starting the download; the rest happens in DownloadFileCompleted.
            DescargarArchivo(dataFile, rutaDescarga & "/" & NOMBRE_DEL_ZIP)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    Private Sub DescargarArchivo(ByVal STRfile As String, ByVal localFile As String)
        Descarga.DownloadFileAsync(New Uri(servidor & mainPath & STRfile), localFile)
    End Sub

    Private Sub Descarga_DownloadProgressChanged(sender As Object, e As DownloadProgressChangedEventArgs) Handles Descarga.DownloadProgressChanged
        ' Sin Content-Length el total es -1 y no se sabe
        If e.TotalBytesToReceive >= 0 Then
            ProgressBar.Maximum = e.TotalBytesToReceive
            ProgressBar.Value = e.BytesReceived
        End If
    End Sub

    ' El archivo está completo y cerrado sólo cuando termina la descarga
    Private Sub Descarga_DownloadFileCompleted(sender As Object, e As ComponentModel.AsyncCompletedEventArgs) Handles Descarga.DownloadFileCompleted
        Try
            If File.Exists(rutaDescarga & "/" & NOMBRE_DEL_ZIP) Then

                UnZip(rutaDescarga & "/" & NOMBRE_DEL_ZIP, rutaDescarga)

                File.Delete(rutaDescarga & "/" & NOMBRE_DEL_ZIP)

            End If

            Application.DoEvents()
            ' With product "DemoApp" this opens DemoApp.7z beside actualizar.exe, a file that must
            ' come out of the unpacked zip.
            Process.Start(rutaDescarga & "/" & infoUpdate.product & ".7z")

            Return
        Catch ex As Exception

            Return
        Finally
            ' Finally runs after both Return paths, so the application exits whether unpacking and
            ' launching worked or threw.
            Application.Exit()
        End Try
    End Sub

    Private Sub frmUpdate_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' VB string equality treats Nothing as "", so this also hides and closes the form when no
        ' request was read at all.
        If (solicitud.tipo = "") Then
            Me.Hide()
            Close()
        End If
    End Sub

    Private Sub btnCancelarUpdate_Click(sender As Object, e As EventArgs) Handles CloseButton.Click
        Try
            Application.Exit()
        Catch
        End Try
    End Sub
End Class
