Option Explicit On
Option Strict On

Imports System.IO
Imports System.Net

Imports Ionic.Zip


Namespace PRIRORIO.WebUpdate
Partial Public Class frmWebUpdate

#Region "Tipi enumerati"
    ''' <summary>
    ''' Phases of an update run. A full run moves through CfgAppDownloading, AppDownloading,
    ''' AppUpdateDownloading, AppDecompressing, AppUpdateDecompressing and Completed, and
    ''' DownloadCompleted then drops it back to Idle.
    ''' </summary>
    Public Enum enmAttivitaWebUpdate
        Idle
        CfgAppDownloading
        AppDownloading
        AppDecompressing
        AppUpdateDownloading
        AppUpdateDecompressing
        Completed
    End Enum

    ''' <summary>
    ''' Flag values: AggiornamentoDisponibile combines them with Or and AsynDownload tests them with
    ''' And, so Nessuno (0) means no update.
    ''' </summary>
    Private Enum enmAggiornamento
        Nessuno = 0
        Application = 1
    End Enum

#End Region

#Region "Variabili private"
    ''' <summary>
    ''' Current phase; AsynDownload switches on it once a file is fully read, to choose the next
    ''' step of the chain.
    ''' </summary>
    Private mAttivita As enmAttivitaWebUpdate = enmAttivitaWebUpdate.Idle

    ''' <summary>
    ''' Transfer state shared by the running download: Download and CheckUpdate overwrite these
    ''' fields, so only one transfer can be in progress, and each must be closed before the next one
    ''' starts.
    ''' </summary>
    Private mobjWebClient As WebClient
    Private mobjStream As Stream
    Private mobjFile As FileStream
    ''' <summary>
    ''' 8192 bytes, matching the count passed to every BeginRead call.
    ''' </summary>
    Private mbytDataBuffer() As Byte = New Byte(8191) {}
    ''' <summary>
    ''' Bytes received for the current file only; it is reset each time a new file transfer starts.
    ''' </summary>
    Private mintReadBytes As Integer
    ''' <summary>
    ''' Expected size of the current file in KB, plus one, used as the progress bar maximum by
    ''' DisplayBar.
    ''' </summary>
    Private mintContentLength As Integer
#End Region

#Region "Variabili pubbliche"
    ''' <summary>
    ''' Set to True only in ExtractZips, right after the first archive has been extracted.
    ''' </summary>
    Public UpdateAvailable As Boolean
#End Region

#Region "Invoker Delegates"
    ''' <summary>
    ''' Delegates for Me.Invoke, so code running on asynchronous read callbacks can update controls
    ''' on the UI thread.
    ''' </summary>
    Private Delegate Sub BarInvoker(ByVal KbCount As Integer)
    Private Delegate Sub ChangeAttivitaInvoker(ByVal Value As enmAttivitaWebUpdate)
    Public Delegate Sub Change_Attivita_Handler(ByVal sender As Object, ByVal Attivita As enmAttivitaWebUpdate)
    Private Delegate Sub CheckUpdateFinishedInvoker(ByVal NewVersionAvailable As Boolean)
    Private Delegate Sub DownloadFinishedInvoker(ByVal Aborted As Boolean)
    Private Delegate Sub ExtractProgressInvoker(ByVal sender As Object, e As ExtractProgressEventArgs)
    Private Delegate Sub LabelInvoker(ByVal Text As String)
#End Region

    '-----------------------------------------------------------------------------------
    ' EVENTI PUBBLICI
    '-----------------------------------------------------------------------------------
    Public Event Change_Attivita As Change_Attivita_Handler

#Region "Proprieta' pubbliche"
    ''' <summary>
    ''' Setting the phase stores it and then invokes ChangeAttivitaUpdate on the UI thread; Invoke
    ''' waits, so the title and Change_Attivita handlers are updated before the setter returns.
    ''' </summary>
    Public Property Attivita() As enmAttivitaWebUpdate
        Get
            Return mAttivita
        End Get
        Friend Set(value As enmAttivitaWebUpdate)
            mAttivita = value
            Me.Invoke(New ChangeAttivitaInvoker(AddressOf ChangeAttivitaUpdate), value)
        End Set
    End Property
#End Region

#Region "Procedure e funzioni pubbliche"
    ''' <summary>
    ''' The update is not started here; the timer tick calls DownloadUpdate later, and the close
    ''' button stays disabled meanwhile.
    ''' </summary>
    Public Sub StartAutomaticUpdate()
        Call DisableCloseButton(Me, Me.CreateParams)
        Me.btnDownload.Enabled = False
        Me.timerAutomatic.Enabled = True
    End Sub

    Public Sub Localize()
        With pLocalize
            Me.lblInfo.Text = .GetDescription(enmAttivitaWebUpdate.CfgAppDownloading)
            Me.btnDownload.Text = .GetDescription("strDownload")
            Me.btnAnnulla.Text = .GetDescription("strAnnulla")
        End With
    End Sub
#End Region

    ''' <summary>
    ''' Starts the full update chain on the UI thread: it probes the XML size, then starts an
    ''' asynchronous download whose completion is handled in AsynDownload.
    ''' </summary>
    Private Sub DownloadUpdate()
        Call DisableCloseButton(Me, Me.CreateParams)
        Me.btnDownload.Enabled = False
        Me.btnAnnulla.Enabled = True
        Me.UpdateAvailable = False
        Me.Attivita = enmAttivitaWebUpdate.CfgAppDownloading
        Me.lblInfo.Text = pLocalize.GetString(enmAttivitaWebUpdate.CfgAppDownloading)
        Dim Length As Long = GetDownloadFileSize(My.Settings.URLAggiornamenti & "adpupdate.xml")
        ' A size of 0 or -1 (probe failed or no length header) is treated as a failed download.
        If Length > 0 Then
            ' Example: 5000 bytes gives 5000/1024 = 4.88, CInt rounds to 5, plus one gives a
            ' maximum of 6 KB.
            mintContentLength = CInt(Length / 1024) + 1
            Call DisplayBar(0)
            Try
                ' The dc parameter adds the current tick count, so every request URL differs and
                ' no cached copy is reused. Download returns after issuing the first read.
                Call Download(My.Settings.URLAggiornamenti & "adpupdate.xml?dc=" & Environment.TickCount.ToString(), My.ApplicationSetting.DirectoryDownload & "\adpupdate.xml")
            Catch ex As Exception
                ' Catches only failures raised synchronously by Download (opening the URL or
                ' creating the file); later read errors are handled inside AsynDownload.
                If mobjStream IsNot Nothing Then mobjStream.Close()
                mobjWebClient.Dispose()
                Call CheckUpdateCompleted(False)
                Me.lblInfo.Text = pLocalize.GetString("str_DownloadFallito")
                Me.Attivita = enmAttivitaWebUpdate.Idle
            End Try
        Else
            ' Passing through Completed before Idle lets Change_Attivita handlers see both phases.
            Attivita = enmAttivitaWebUpdate.Completed
            Call CheckUpdateCompleted(False)
            Me.lblInfo.Text = pLocalize.GetString("str_DownloadFallito")
            Me.Attivita = enmAttivitaWebUpdate.Idle
        End If
    End Sub

    ''' <summary>
    ''' Sends a full request and closes the response after the headers arrive; ContentLength comes
    ''' from those headers. Errors show their message through Invoke, so this also works when called
    ''' from a read callback, and return -1.
    ''' </summary>
    Private Function GetDownloadFileSize(FileUrl As String) As Long
        Try
            Dim req As HttpWebRequest = CType(WebRequest.Create(FileUrl), HttpWebRequest)
            Dim rep As HttpWebResponse = CType(req.GetResponse(), HttpWebResponse)
            rep.Close()
            GetDownloadFileSize = rep.ContentLength
        Catch ex As Exception
            Me.Invoke(New LabelInvoker(AddressOf LabelUpdate), ex.Message)
            GetDownloadFileSize = -1
        End Try
    End Function

    ''' <summary>
    ''' Downloads only the XML and compares versions, reporting the result through
    ''' CheckUpdateCompleted. No archive is fetched. On a failed size probe, DownloadCompleted runs
    ''' with the phase Idle and shows the failure message.
    ''' </summary>
    Public Sub CheckUpdate()

        Dim Length As Long = GetDownloadFileSize(My.Settings.URLAggiornamenti & "adpupdate.xml")
        If Length > 0 Then
            mintContentLength = CInt(Length / 1024) + 1
            Call DisplayBar(0)
            Call CheckUpdate(My.Settings.URLAggiornamenti & "adpupdate.xml?dc=" & Environment.TickCount.ToString(), My.ApplicationSetting.DirectoryDownload & "\adpupdate.xml")
        Else
            Attivita = enmAttivitaWebUpdate.Idle
            Call DownloadCompleted(False)
        End If
    End Sub

    ''' <summary>
    ''' Opens the source and target, then issues the first read. AsynCheckUpdate continues the loop
    ''' from the callback.
    ''' </summary>
    Private Sub CheckUpdate(ByVal sUrl As String, ByVal sFilePath As String)
        mintReadBytes = 0
        mobjWebClient = New WebClient
        mobjStream = mobjWebClient.OpenRead(sUrl)
        mobjFile = New FileStream(sFilePath, FileMode.Create)
        mobjStream.BeginRead(mbytDataBuffer, 0, 8192, New AsyncCallback(AddressOf AsynCheckUpdate), Nothing)
    End Sub

    ''' <summary>
    ''' Runs on a callback thread, one call per chunk. Each chunk is written and the next read is
    ''' issued; a zero-byte read marks the end of the stream, and the saved XML is then compared
    ''' with the local version.
    ''' </summary>
    Private Sub AsynCheckUpdate(ar As IAsyncResult)
        Dim Disponibile As Boolean

        Try
            Dim bytesRead As Integer = mobjStream.EndRead(ar)
            If bytesRead < 1 Then
                mobjStream.Close()
                mobjFile.Close()
                mobjWebClient.Dispose()
                Disponibile = (AggiornamentoDisponibile() <> enmAggiornamento.Nessuno)
                ' Version comparison happens after the file is closed, because
                ' AggiornamentoDisponibile reads the XML from disk.
                Me.Invoke(New CheckUpdateFinishedInvoker(AddressOf CheckUpdateCompleted), Disponibile)
            Else
                mobjFile.Write(mbytDataBuffer, 0, bytesRead)
                'reinizializzo la lettura in modo asincrono
                mobjStream.BeginRead(mbytDataBuffer, 0, 8192, New AsyncCallback(AddressOf AsynCheckUpdate), Nothing)
            End If

        Catch ex As Exception
            mobjStream.Close()
            mobjFile.Close()
            mobjWebClient.Dispose()
            Me.Invoke(New CheckUpdateFinishedInvoker(AddressOf CheckUpdateCompleted), False)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread and restores the buttons whatever the outcome.
    ''' </summary>
    Private Sub CheckUpdateCompleted(ByVal NewVersionAvailable As Boolean)
        With pLocalize
            Call EnableCloseButton(Me, Me.CreateParams)
            Me.btnDownload.Enabled = True
            Me.btnAnnulla.Enabled = False
            If NewVersionAvailable Then
                Me.lblInfo.Text = .GetString("str_AggiornamentoDisponibile")
            Else
                Me.lblInfo.Text = .GetString("str_NessunAggiornamento")
            End If
        End With
    End Sub

    ''' <summary>
    ''' Same read loop as CheckUpdate, but with NoCacheNoStore, and each chunk is handled by
    ''' AsynDownload.
    ''' </summary>
    Private Sub Download(ByVal sUrl As String, ByVal sFilePath As String)
        mintReadBytes = 0
        mobjWebClient = New WebClient()
        mobjWebClient.CachePolicy = New System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.NoCacheNoStore)
        mobjStream = mobjWebClient.OpenRead(sUrl)
        mobjFile = New FileStream(sFilePath, FileMode.Create)
        mobjStream.BeginRead(mbytDataBuffer, 0, 8192, New AsyncCallback(AddressOf AsynDownload), Nothing)
    End Sub

    ''' <summary>
    ''' Handles one chunk per call. Cancel is detected by the cancel button being disabled, so it
    ''' takes effect only when the read already in flight completes.
    ''' </summary>
    Private Sub AsynDownload(ByVal ar As IAsyncResult)
        Try
            Dim valObject(0) As Object
            Dim bytesRead As Integer = mobjStream.EndRead(ar)
            If Not btnAnnulla.Enabled OrElse bytesRead < 1 Then
                mobjStream.Close()
                mobjFile.Close()
                mobjWebClient.Dispose()
                ' The button is still enabled, so the whole file arrived without cancel.
                If btnAnnulla.Enabled Then
                    Select Case Attivita
                        Case enmAttivitaWebUpdate.CfgAppDownloading

                            ' Copies the fresh XML into the update directory, overwriting any
                            ' previous copy.
                            File.Copy(My.ApplicationSetting.DirectoryDownload & "\adpupdate.xml", My.ApplicationSetting.DirectoryAggiornamento & "\adpupdate.xml", True)
                            Dim scAggiornamento As enmAggiornamento = AggiornamentoDisponibile()
                            If (scAggiornamento And enmAggiornamento.Application) = enmAggiornamento.Application Then
                                Dim Length As Long = GetDownloadFileSize(My.Settings.URLAggiornamenti & "garritroupdate.zip")
                                ' If the probe failed (-1), -1/1024 rounds to 0, so the maximum
                                ' becomes 1 KB.
                                mintContentLength = CInt(Length / 1024) + 1
                                Me.Invoke(New BarInvoker(AddressOf DisplayBar), 0)

                                Attivita = enmAttivitaWebUpdate.AppDownloading
                                ' Starts the next transfer from inside this callback; the new read
                                ' loop replaces the closed stream and file.
                                Call Download(My.Settings.URLAggiornamenti & "garritroupdate.zip?dc=" & Environment.TickCount.ToString(), My.ApplicationSetting.DirectoryDownload & "\garritroupdate.zip")

                            Else
                                ' Phase is still CfgAppDownloading, so DownloadCompleted shows the
                                ' "no update" message.
                                Me.Invoke(New DownloadFinishedInvoker(AddressOf DownloadCompleted), False)
                            End If


                        Case enmAttivitaWebUpdate.AppDownloading
                            Attivita = enmAttivitaWebUpdate.AppUpdateDownloading
                            ' No size probe for this archive, so the progress maximum keeps the
                            ' previous archive's value; DisplayBar clamps values above it.
                            Call Download(My.Settings.URLAggiornamenti & "adpupd.zip?dc=" & Environment.TickCount.ToString(), My.ApplicationSetting.DirectoryDownload & "\adpupd.zip")

                        Case enmAttivitaWebUpdate.AppUpdateDownloading
                            Attivita = enmAttivitaWebUpdate.AppDecompressing
                            ' Extraction runs on this callback thread; ExtractZips marshals its
                            ' own UI updates.
                            Call ExtractZips()

                    End Select

                Else
                    ' The cancel path: Aborted = True shows the cancelled message.
                    Me.Invoke(New DownloadFinishedInvoker(AddressOf DownloadCompleted), True)
                End If
            Else
                mintReadBytes += bytesRead
                ' Example: after three full buffers, 24576 bytes gives 24 KB.
                valObject(0) = CInt(mintReadBytes / 1024)
                Me.Invoke(New BarInvoker(AddressOf DisplayBar), valObject)
                mobjFile.Write(mbytDataBuffer, 0, bytesRead)
                'reinizializzo la lettura in modo asincrono
                mobjStream.BeginRead(mbytDataBuffer, 0, 8192, New AsyncCallback(AddressOf AsynDownload), Nothing)
            End If
        Catch ex As Exception
            ' Any error ends the chain: the error text is shown first, then
            ' DownloadCompleted(False) resets the buttons.
            mobjStream.Close()
            mobjFile.Close()
            mobjWebClient.Dispose()
            Me.Invoke(New LabelInvoker(AddressOf LabelUpdate), ex.Message)
            Me.Invoke(New DownloadFinishedInvoker(AddressOf DownloadCompleted), False)
        End Try
    End Sub

    ''' <summary>
    ''' Clamps the value to the maximum, so a maximum of 6 with a value of 7 shows 6.
    ''' </summary>
    Private Sub DisplayBar(ByVal Value As Integer)
        Me.prgBar.Maximum = mintContentLength
        If Me.prgBar.Maximum > Value Then
            Me.prgBar.Value = Value
        Else
            Me.prgBar.Value = mintContentLength
        End If

        Dim valAttivita(0 To 3) As String
        valAttivita(0) = My.Settings.URLAggiornamenti & "garritroupdate.zip"
        valAttivita(1) = Value.ToString
        valAttivita(2) = mintContentLength.ToString
        ' The percentage is computed in Double: 3 of 6 gives 50. mintContentLength is at least 1
        ' in the callers shown, because each sets it to CInt(size/1024)+1 with size ≥ -1.
        valAttivita(3) = CInt(Value / mintContentLength * 100).ToString

        Me.lblInfo.Text = pLocalize.GetString(enmAttivitaWebUpdate.AppDownloading, (valAttivita))
    End Sub

    Private Sub ChangeAttivitaUpdate(ByVal Value As enmAttivitaWebUpdate)
        ' The title shows the enum name, such as "… WebUpdate - AppDownloading".
        Me.Text = String.Format("{0} WebUpdate - {1}", pcstAppInstalledProductName, Value.ToString())
        RaiseEvent Change_Attivita(Me, Value)
    End Sub

    Private Sub LabelUpdate(ByVal Text As String)
        Me.lblInfo.Text = Text
    End Sub

    Private Sub frmWebUpdate_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = String.Format("{0} WebUpdate", pcstAppInstalledProductName)
        Me.Localize()
        InizializzaPercorsoLavoro()
    End Sub

    Private Sub btnChiudi_Click(sender As Object, e As EventArgs) Handles btnChiudi.Click
        Me.Close()
    End Sub

    Private Sub timerAutomatic_Tick(sender As Object, e As EventArgs) Handles timerAutomatic.Tick
        ' Disabling the timer first makes the tick a one-shot.
        Me.timerAutomatic.Enabled = False
        Call DownloadUpdate()
    End Sub

#Region "Pulsanti della form"
    Private Sub btnDownload_Click(sender As Object, e As EventArgs) Handles btnDownload.Click
        Call DownloadUpdate()
    End Sub

    Private Sub btnAnnulla_Click(sender As Object, e As EventArgs) Handles btnAnnulla.Click
        ' Only disables the button; AsynDownload polls that state to abort.
        Me.btnAnnulla.Enabled = False
    End Sub


    ''' <summary>
    ''' Picks the message by phase. Completed means both steps finished; CfgAppDownloading means the
    ''' XML was read but no newer version was found; any other phase is a failure. It always ends in
    ''' Idle.
    ''' </summary>
    Private Sub DownloadCompleted(ByVal Aborted As Boolean)
        Call EnableCloseButton(Me, Me.CreateParams)
        Me.btnAnnulla.Enabled = False
        Me.btnDownload.Enabled = True
        If Aborted Then
            Me.lblInfo.Text = pLocalize.GetString("str_DownloadAnnullato")
        Else
            If Me.Attivita = enmAttivitaWebUpdate.Completed Then
                Me.SuspendLayout()
                Me.btnChiudi.Visible = True
                Me.btnAnnulla.Visible = False
                Me.btnDownload.Visible = False
                Me.lblInfo.Text = pLocalize.GetString(enmAttivitaWebUpdate.Completed)
                Me.ResumeLayout()
            Else
                If Me.Attivita = enmAttivitaWebUpdate.CfgAppDownloading Then
                    Me.lblInfo.Text = pLocalize.GetString("str_NessunAggiornamento")
                Else
                    Me.lblInfo.Text = pLocalize.GetString("str_DownloadFallito")
                End If
            End If
        End If
        Me.Attivita = enmAttivitaWebUpdate.Idle
    End Sub

#End Region

    Private Sub ExtractProgress(ByVal sender As Object, e As ExtractProgressEventArgs)

        ' Extraction events arrive on the extracting thread, so the method re-invokes itself on
        ' the UI thread.
        If (prgBar.InvokeRequired) Then
            Me.Invoke(New ExtractProgressInvoker(AddressOf ExtractProgress), sender, e)
        Else
            'set the maximum value of the progress bar to be the number of total entries to extract
            prgBar.Maximum = e.EntriesTotal
            'update the progress bar with the incremental value given through the 'ExtractProgress' event
            prgBar.Value = e.EntriesExtracted
        End If
    End Sub

    ''' <summary>
    ''' The first archive is extracted with folders flattened. The second is optional and keeps its
    ''' folder structure. Finally always runs DownloadCompleted; the phase reaches Completed only if
    ''' both extractions succeed, otherwise it stays at a decompressing phase and the failure
    ''' message is shown.
    ''' </summary>
    Private Sub ExtractZips()
        Try
            Using zip As ZipFile = New ZipFile(My.ApplicationSetting.DirectoryDownload & "\garritroupdate.zip")
                Me.Invoke(New LabelInvoker(AddressOf Me.LabelUpdate), New Object() {pLocalize.GetString(Me.Attivita, (New String() {"garritroupdate.zip"}))})
                AddHandler zip.ExtractProgress, AddressOf ExtractProgress
                zip.FlattenFoldersOnExtract = True
                zip.StatusMessageTextWriter = Console.Out
                zip.ExtractExistingFile = ExtractExistingFileAction.OverwriteSilently
                zip.ExtractAll(My.ApplicationSetting.DirectoryAggiornamento)
                ' Set before the optional second archive, so it stays True even if that later step
                ' fails.
                UpdateAvailable = True
            End Using

            If File.Exists(My.ApplicationSetting.DirectoryDownload & "\adpupd.zip") Then
                Me.Attivita = enmAttivitaWebUpdate.AppUpdateDecompressing
                Using zip As ZipFile = New ZipFile(My.ApplicationSetting.DirectoryDownload & "\adpupd.zip")
                    Me.Invoke(New LabelInvoker(AddressOf Me.LabelUpdate), New Object() {pLocalize.GetString(Me.Attivita, (New String() {"adpupd.zip"}))})
                    AddHandler zip.ExtractProgress, AddressOf ExtractProgress
                    zip.FlattenFoldersOnExtract = False
                    zip.StatusMessageTextWriter = Console.Out
                    zip.ExtractExistingFile = ExtractExistingFileAction.OverwriteSilently
                    zip.ExtractAll(My.ApplicationSetting.DirectoryAggiornamento)
                End Using
            End If

            Me.Attivita = enmAttivitaWebUpdate.Completed
        Catch ex As Exception
            Me.Invoke(New LabelInvoker(AddressOf Me.LabelUpdate), ex.Message)
        Finally
            Me.Invoke(New DownloadFinishedInvoker(AddressOf Me.DownloadCompleted), False)
        End Try
    End Sub


    ''' <summary>
    ''' Returns Application only when the local version is non-blank, the remote one parses, and the
    ''' remote one is greater. Comparison is by component, so 1.2.10 &gt; 1.2.9. An unparseable
    ''' local version throws, and the error reaches the calling callback's Catch.
    ''' </summary>
    Private Function AggiornamentoDisponibile() As enmAggiornamento
        Dim VersioneRemoto As String
        Dim VersioneLocale As String
        Dim Aggiornamento As enmAggiornamento

        VersioneRemoto = GetVersioneXml(My.ApplicationSetting.DirectoryDownload & "\adpupdate.xml")
        VersioneLocale = VersioneCorrente
        Dim Remoto As System.Version = Nothing
        If Not String.IsNullOrWhiteSpace(VersioneLocale) AndAlso System.Version.TryParse(VersioneRemoto, Remoto) AndAlso Remoto > System.Version.Parse(VersioneLocale) Then
            Aggiornamento = Aggiornamento Or enmAggiornamento.Application
        End If

        Return Aggiornamento
    End Function
End Class
End Namespace
