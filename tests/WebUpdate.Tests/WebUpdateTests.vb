Imports System.Collections.Concurrent
Imports System.IO.Compression
Imports System.Net
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class WebUpdateTests

    ''' <summary>
    ''' A fresh temp folder that the listener serves. This folder, the fixed port and the shared
    ''' work folder below are why the assembly turns test parallelization off.
    ''' </summary>
    Private Shared ReadOnly Cartella As String = Path.Combine(Path.GetTempPath(), "webupdate-tests", Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' The tests expect the library's PercorsoLavoro to resolve here. Files one test leaves under
    ''' it are still there for the next test.
    ''' </summary>
    Private Shared ReadOnly PercorsoLavoro As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "App")
    ''' <summary>
    ''' The shared initializer sets this up on first use of the class, so the server is running
    ''' before any test runs.
    ''' </summary>
    Private Shared ReadOnly Ascoltatore As HttpListener = AvviaAscoltatore()

    ''' <summary>
    ''' Serves Cartella on 127.0.0.1:18765 and points URLAggiornamenti at it (the test runner's own
    ''' config is what Mono reads the setting from, so it is set on the library's settings here).
    ''' </summary>
    Private Shared Function AvviaAscoltatore() As HttpListener
        Directory.CreateDirectory(Cartella)
        Dim l As New HttpListener()
        l.Prefixes.Add("http://127.0.0.1:18765/")
        l.Start()
        Dim t As New Thread(
            Sub()
                While l.IsListening
                    ' An error in one request is swallowed, and the loop goes on serving;
                    ' GetContext blocks until the next request arrives.
                    Try
                        Dim c As HttpListenerContext = l.GetContext()
                        Dim file As String = Path.Combine(Cartella, c.Request.Url.AbsolutePath.TrimStart("/"c))
                        If IO.File.Exists(file) Then
                            Dim bytes As Byte() = IO.File.ReadAllBytes(file)
                            ' The length is set for HEAD too, so a HEAD request learns a file's
                            ' size without receiving its bytes.
                            c.Response.ContentLength64 = bytes.Length
                            If c.Request.HttpMethod <> "HEAD" Then c.Response.OutputStream.Write(bytes, 0, bytes.Length)
                        Else
                            ' CheckUpdate_EndsWithTheFailedDownloadTextWithoutAdpupdateXml relies
                            ' on this 404 to make the first download fail.
                            c.Response.StatusCode = 404
                        End If
                        c.Response.Close()
                    Catch
                    End Try
                End While
            End Sub)
        t.IsBackground = True
        t.Start()
        ' The settings object belongs to the library's assembly, so it is found by reflection and
        ' set by late binding. The new URL lives only in memory, since Save is never called.
        Dim impostazioni As Object = GetType(modGenerale).Assembly.GetType("My.MySettings").GetProperty("Default").GetValue(Nothing)
        impostazioni("URLAggiornamenti") = "http://127.0.0.1:18765/"
        Return l
    End Function

    ''' <summary>
    ''' Empties Cartella first. A Versione of Nothing publishes nothing, so every request then gets
    ''' 404.
    ''' </summary>
    Private Shared Sub Pubblica(ByVal Versione As String, Optional ByVal Dimensione As Integer = 4096)
        For Each f As String In Directory.GetFiles(Cartella)
            IO.File.Delete(f)
        Next
        If Versione Is Nothing Then Return
        ' The version is the text of update/versione/garritroupdate.zip, and an XML comment comes
        ' before the root element.
        IO.File.WriteAllText(Path.Combine(Cartella, "adpupdate.xml"), "<?xml version=""1.0""?><!-- versione --><update><versione><garritroupdate.zip>" & Versione & "</garritroupdate.zip></versione></update>")
        ' CheckUpdate_DownloadsAndUnpacksANewerVersion expects GarriTro.msi directly under
        ' Aggiornamento but PRIRORIOUpdate.exe under Aggiornamento\Setup. So unpacking drops this
        ' entry's bin folder and keeps the other entry's Setup folder.
        Zip(Path.Combine(Cartella, "garritroupdate.zip"), "bin/GarriTro.msi", Dimensione)
        Zip(Path.Combine(Cartella, "adpupd.zip"), "Setup/PRIRORIOUpdate.exe", Dimensione)
    End Sub

    Private Shared Sub Zip(ByVal File As String, ByVal Voce As String, ByVal Dimensione As Integer)
        Dim dati(Dimensione - 1) As Byte
        ' Seeded with the length of the entry name, so the bytes repeat from run to run:
        ' bin/GarriTro.msi seeds 16 and Setup/PRIRORIOUpdate.exe seeds 24.
        Call New Random(Voce.Length).NextBytes(dati)
        ' Create mode refuses a file that already exists, which is why Pubblica deletes the served
        ' files first.
        Using z As ZipArchive = ZipFile.Open(File, ZipArchiveMode.Create)
            Using s As Stream = z.CreateEntry(Voce).Open()
                s.Write(dati, 0, dati.Length)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Runs modGenerale.CheckUpdate (or Avvia) on a UI thread of its own and gives the activities
    ''' the handler saw, up to the first Idle, and the form's message.
    ''' </summary>
    Private Shared Function Aggiorna(ByRef Messaggio As String, Optional ByVal Avvia As Func(Of frmWebUpdate.Change_Attivita_Handler, frmWebUpdate) = Nothing) As List(Of frmWebUpdate.enmAttivitaWebUpdate)
        If Avvia Is Nothing Then Avvia = AddressOf modGenerale.CheckUpdate
        ' The handler enqueues on the UI thread while the test thread reads, hence a concurrent
        ' queue.
        Dim attivita As New ConcurrentQueue(Of frmWebUpdate.enmAttivitaWebUpdate)
        Dim form As frmWebUpdate = Nothing
        Dim fine As New ManualResetEventSlim()
        Dim ui As New Thread(
            Sub()
                ' The host form gives Application.Run a message loop. Starting the update from its
                ' Shown event means the loop is already running and frmWebUpdate is created on
                ' this thread.
                Dim host As New Form With {.ShowInTaskbar = False}
                AddHandler host.Shown,
                    Sub()
                        form = Avvia(
                            Sub(sender, a)
                                attivita.Enqueue(a)
                                If a = frmWebUpdate.enmAttivitaWebUpdate.Idle Then fine.Set()
                            End Sub)
                    End Sub
                Application.Run(host)
            End Sub)
        ' Windows Forms needs a single-threaded apartment; the thread runs in the background so a
        ' hung update cannot keep the process alive.
        ui.SetApartmentState(ApartmentState.STA)
        ui.IsBackground = True
        ui.Start()
        ' Returns as soon as the handler sees Idle, or fails the test after 60 seconds; activities
        ' that come after Idle are not waited for.
        Assert.True(fine.Wait(60000), "the update did not end")
        ' Controls must be used on the thread that created them, so the label is read, and the
        ' loop ended, through Invoke.
        Messaggio = CStr(form.Invoke(Function() form.Controls("lblInfo").Text))
        form.Invoke(Sub() Application.ExitThread())
        Return attivita.ToList()
    End Function

    <Fact>
    Public Sub CheckUpdate_DownloadsAndUnpacksANewerVersion()
        ' Version 1.1 is above the 0001.0000.0000.0000 that VersioneCorrente gives, so the full
        ' download, unpack and completion sequence is expected.
        Pubblica("0001.0001.0000.0000")
        Dim messaggio As String = Nothing
        Dim attivita As List(Of frmWebUpdate.enmAttivitaWebUpdate) = Aggiorna(messaggio)

        Assert.Equal(New frmWebUpdate.enmAttivitaWebUpdate() {frmWebUpdate.enmAttivitaWebUpdate.CfgAppDownloading, frmWebUpdate.enmAttivitaWebUpdate.AppDownloading,
                      frmWebUpdate.enmAttivitaWebUpdate.AppUpdateDownloading, frmWebUpdate.enmAttivitaWebUpdate.AppDecompressing,
                      frmWebUpdate.enmAttivitaWebUpdate.AppUpdateDecompressing, frmWebUpdate.enmAttivitaWebUpdate.Completed,
                      frmWebUpdate.enmAttivitaWebUpdate.Idle}, attivita.ToArray())
        Assert.Equal("Aggiornamento completato", messaggio)
        Dim aggiornamento As String = Path.Combine(PercorsoLavoro, "Aggiornamento")
        Assert.Equal(4096, New FileInfo(Path.Combine(aggiornamento, "GarriTro.msi")).Length)
        Assert.True(IO.File.Exists(Path.Combine(aggiornamento, "Setup", "PRIRORIOUpdate.exe")))

        ' A second, newer release with 16-byte entries is unpacked over the first run's files and
        ' must still complete.
        Pubblica("0001.0002.0000.0000", 16)
        Aggiorna(messaggio)
        Assert.Equal("Aggiornamento completato", messaggio)
    End Sub

    <Fact>
    Public Sub CheckUpdate_EndsWithNoUpdateOnTheSameVersion()
        Pubblica(modGenerale.VersioneCorrente)

        ' Removes a zip left by an earlier test, so the final check shows that this run downloaded
        ' nothing.
        IO.File.Delete(Path.Combine(PercorsoLavoro, "Download", "garritroupdate.zip"))
        Dim messaggio As String = Nothing
        Dim attivita As List(Of frmWebUpdate.enmAttivitaWebUpdate) = Aggiorna(messaggio)

        Assert.Equal(New frmWebUpdate.enmAttivitaWebUpdate() {frmWebUpdate.enmAttivitaWebUpdate.CfgAppDownloading, frmWebUpdate.enmAttivitaWebUpdate.Idle}, attivita.ToArray())
        Assert.Equal("Nessun aggiornamento disponibile", messaggio)
        Assert.False(IO.File.Exists(Path.Combine(PercorsoLavoro, "Download", "garritroupdate.zip")))

        Pubblica("1.0.0.0")
        Aggiorna(messaggio)
        Assert.Equal("Nessun aggiornamento disponibile", messaggio)
        Assert.False(IO.File.Exists(Path.Combine(PercorsoLavoro, "Download", "garritroupdate.zip")))
    End Sub

    <Fact>
    Public Sub CheckUpdate_EndsWithTheFailedDownloadTextWithoutAdpupdateXml()
        Pubblica(Nothing)
        Dim messaggio As String = Nothing
        Dim attivita As List(Of frmWebUpdate.enmAttivitaWebUpdate) = Aggiorna(messaggio)

        Assert.Equal("Download non riuscito", messaggio)
        Assert.DoesNotContain(frmWebUpdate.enmAttivitaWebUpdate.AppDownloading, attivita)

        ' The same failure through frmWebUpdate's own CheckUpdate. The handler is attached before
        ' Show so no activity is missed. BeginInvoke needs the handle that Show creates, and it
        ' starts the check once the form's loop processes it.
        Aggiorna(messaggio,
            Function(Gestore)
                Dim form As New frmWebUpdate()
                AddHandler form.Change_Attivita, Gestore
                form.Show()
                form.BeginInvoke(New Action(AddressOf form.CheckUpdate))
                Return form
            End Function)
        Assert.Equal("Download non riuscito", messaggio)

        Pubblica("0001.0001.0000.0000")
        ' A folder sitting where the downloaded adpupdate.xml must be saved makes the save fail,
        ' even though the server has the file. Finally removes the folder so later tests can
        ' download.
        Dim ingombro As String = Path.Combine(PercorsoLavoro, "Download", "adpupdate.xml")
        IO.File.Delete(ingombro)
        Directory.CreateDirectory(ingombro)
        Try
            Aggiorna(messaggio)
            Assert.Equal("Download non riuscito", messaggio)
        Finally
            Directory.Delete(ingombro)
        End Try
    End Sub

    <Fact>
    Public Sub WindowsInstaller_VersionInstallSourceAndInstalls()
        Dim sorgente As String = Path.Combine(Cartella, "Setup")
        Directory.CreateDirectory(sorgente)
        ' The stub reads and logs beside its own assembly, which this test expects to be the
        ' test's base directory.
        Dim prodotti As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WindowsInstaller.products.xml")
        Dim registro As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WindowsInstaller.log")
        Dim originale As String = IO.File.ReadAllText(prodotti)
        ' Two products: one with a different UpgradeCode that must be ignored, and GarriTro with
        ' the library's upgrade code and an InstallSource ending in a backslash.
        IO.File.WriteAllText(prodotti, "<products><product code=""{P1}"" InstalledProductName=""Altro"" VersionString=""9.9.9"" UpgradeCode=""{X}"" />" &
            "<product code=""{P2}"" InstalledProductName=""GarriTro"" VersionString=""2.5.317"" UpgradeCode=""" & modGenerale.pcstAppUpdateCode & """ InstallSource=""" & sorgente & "\"" PackageName=""GarriTro.msi"" /></products>")
        IO.File.Delete(registro)
        Try
            ' VersionString 2.5.317 comes back as four zero-padded parts: 317 goes to the last
            ' part and 0000 fills the third.
            Assert.Equal("0002.0005.0000.0317", WI.GetMWIInstalledProductVersion("GarriTro", modGenerale.pcstAppUpdateCode))
            Assert.Equal("2.5.317", WI.GetMWIInstalledProductVersion("GarriTro", modGenerale.pcstAppUpdateCode, False))
            Assert.Equal("", WI.GetMWIInstalledProductVersion("GarriTro", "{ALTRO}"))
            Assert.Equal(sorgente, WI.GetMWIInstalledProductInstallSource("GarriTro", modGenerale.pcstAppUpdateCode))
            Assert.False(WI.IsMWIProductPackagePresent("GarriTro", modGenerale.pcstAppUpdateCode))
            IO.File.WriteAllText(Path.Combine(sorgente, "GarriTro.msi"), "vecchio")

            Assert.True(WI.IsMWIProductPackagePresent("GarriTro", modGenerale.pcstAppUpdateCode))
            Dim pacchetto As String = Path.Combine(Cartella, "GarriTro.msi")
            IO.File.WriteAllText(pacchetto, "nuovo")
            ' The new package is copied over InstallSource\GarriTro.msi and installed from there
            ' with an empty property string, hence the trailing space in the logged line.
            Assert.True(WI.InstallaAggiornamento("GarriTro", modGenerale.pcstAppUpdateCode, pacchetto))
            Assert.Equal("nuovo", IO.File.ReadAllText(Path.Combine(sorgente, "GarriTro.msi")))
            Dim patch As String = Path.Combine(Cartella, "GarriTro.msp")
            IO.File.WriteAllText(patch, "patch")
            Assert.True(WI.InstallaPatch("GarriTro", modGenerale.pcstAppUpdateCode, patch))
            Assert.Equal({"InstallProduct " & sorgente & "\GarriTro.msi ", "ApplyPatch " & sorgente & "\GarriTro.msp 0 REINSTALL=ALL REINSTALLMODE=emus"}, IO.File.ReadAllLines(registro))
        Finally
            IO.File.WriteAllText(prodotti, originale)
        End Try
    End Sub

    <Fact>
    Public Sub VersioneCorrente_ComesFromTheInstalledProduct()
        Assert.Equal("0001.0000.0000.0000", modGenerale.VersioneCorrente)
    End Sub

    <Fact>
    Public Sub Normalizza_DropsOneTrailingSeparator()
        Environment.SetEnvironmentVariable("WEBUPDATE_TEST", "/opt/garritro")
        ' The variable is expanded and one trailing backslash is dropped, while the forward slash
        ' in its value is kept. NormalizzaURL instead turns backslashes into slashes before
        ' dropping the trailing separator.
        Assert.Equal("/opt/garritro\Setup", modGenerale.NormalizzaPercorso("%WEBUPDATE_TEST%\Setup\"))
        Assert.Equal("/opt/garritro", modGenerale.NormalizzaPercorso("%WEBUPDATE_TEST%"))
        Assert.Equal("http://host/a/b", modGenerale.NormalizzaURL("http://host\a\b\"))
        Assert.Equal("http://host/a", modGenerale.NormalizzaURL("http://host/a"))
    End Sub

    <Fact>
    Public Sub GetVersioneXml_GivesEmptyWithoutTheNode()
        Dim file As String = Path.Combine(Cartella, "senza.xml")
        IO.File.WriteAllText(file, "<update><altro/></update>")
        ' Both a file without the version node and a missing file give an empty string rather than
        ' an error.
        Assert.Equal("", modGenerale.GetVersioneXml(file))
        Assert.Equal("", modGenerale.GetVersioneXml(Path.Combine(Cartella, "manca.xml")))
    End Sub
End Class
