' Holds the updater's shared settings and helpers: the identifiers and file names it looks for, a
' cached installed version, path and URL normalisation, working-folder setup, and reading the
' version from the update XML. It also toggles a form's close button through the window class
' style and starts the automatic update form. The installed version comes from the installer
' lookup in WI and is kept in one module field that both version properties write.
Imports System.IO
Imports System.Reflection

Namespace PRIRORIO.WebUpdate
Public Module modGenerale

    ''' <summary>
    ''' One Localize instance shared by the whole program.
    ''' </summary>
    Public pLocalize As New Localize

    ''' <summary>
    ''' The upgrade code and the installed product name must both match for the lookups in WI to
    ''' find the product.
    ''' </summary>
    Public Const pcstAppUpdateCode As String = "{EC8F8BE2-C3A4-45DC-8565-0EB77E3D274D}"
    Public Const pcstAppInstalledProductName As String = "GarriTro"
    Public Const pcstCfgUpdate As String = "adpupdate.xml"  'path relativa
    Public Const pcstZipAppUpdate As String = "garritroupdate.zip"
    Public Const pcstMsiApp As String = "GarriTro.msi"
    Public Const pcstZipUpdate As String = "adpupd.zip"
    Public Const pcstExeUpdate As String = "PRIRORIOUpdate.exe"

    ''' <summary>
    ''' Indexes for the class-long functions; only GCL_STYLE is used here.
    ''' </summary>
    Private Enum ClassLongFlags As Integer
        GCLP_MENUNAME = -8
        GCLP_HBRBACKGROUND = -10
        GCLP_HCURSOR = -12
        GCLP_HICON = -14
        GCLP_HMODULE = -16
        GCL_CBWNDEXTRA = -18
        GCL_CBCLSEXTRA = -20
        GCLP_WNDPROC = -24
        GCL_STYLE = -26
        GCLP_HICONSM = -34
        GCW_ATOM = -32
    End Enum


    <Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="SetClassLong")> _
    Private Function SetClassLongPtr32(ByVal hWnd As Runtime.InteropServices.HandleRef, ByVal nIndex As Integer, ByVal dwNewLong As UInteger) As UInteger
    End Function

    <Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="SetClassLongPtr")> _
    Private Function SetClassLongPtr64(ByVal hWnd As Runtime.InteropServices.HandleRef, ByVal nIndex As Integer, ByVal dwNewLong As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Chooses the export by pointer size: SetClassLongPtr in 64-bit processes, SetClassLong in
    ''' 32-bit ones, where the value is narrowed to 32 bits and the result widened back into an
    ''' IntPtr.
    ''' </summary>
    Private Function SetClassLong(ByVal hWnd As Runtime.InteropServices.HandleRef, ByVal nIndex As Integer, ByVal dwNewLong As IntPtr) As IntPtr
        If (IntPtr.Size > 4) Then
            Return SetClassLongPtr64(hWnd, nIndex, dwNewLong)
        Else
            Return New IntPtr(SetClassLongPtr32(hWnd, nIndex, dwNewLong.ToInt32))
        End If
    End Function

    ''' <summary>
    ''' Cache shared by both version properties; Nothing means not read yet.
    ''' </summary>
    Private mVersioneCorrente As String = Nothing
    Public ReadOnly Property VersioneCorrenteDebug As String
        Get
            ' Reading this property also overwrites the cache, so later reads of VersioneCorrente
            ' return this fixed value instead of querying the installer.
            mVersioneCorrente = "9000.0000.0000.0000"
            Return mVersioneCorrente
        End Get
    End Property

    Public ReadOnly Property VersioneCorrente As String
        Get
            ' The lookup runs once, and because it fails with an empty string rather than Nothing,
            ' a failed lookup is cached and not retried.
            If mVersioneCorrente Is Nothing Then
                mVersioneCorrente = WI.GetMWIInstalledProductVersion(modGenerale.pcstAppInstalledProductName, modGenerale.pcstAppUpdateCode)
            End If
            Return mVersioneCorrente
        End Get
    End Property


    Public Function NormalizzaPercorso(ByVal Percorso As String) As String
        Dim X As String = Environment.ExpandEnvironmentVariables(Percorso)
        If Right$(Percorso, 1) = "\" Then
            Return Left$(X, Len(X) - 1)
        End If
        Return X
    End Function

    Public Function NormalizzaURL(ByVal URL As String) As String
        Dim X As String = URL.Replace("\", "/")
        If Right$(X, 1) = "/" Then
            Return Left$(X, Len(X) - 1)
        End If
        Return X
    End Function

    Public Sub InizializzaPercorsoLavoro()

        ' A blank or whitespace-only setting falls back to a folder named after the assembly under
        ' the user's local application data.
        If String.IsNullOrWhiteSpace(My.Settings.PercorsoLavoro) Then
            My.Settings.PercorsoLavoro = GetWorkingFolder()
        End If

        ' CreateDirectory also creates any missing parent folders.
        If Not Directory.Exists(My.Settings.PercorsoLavoro) Then
            Directory.CreateDirectory(My.Settings.PercorsoLavoro)
        End If

        If Not Directory.Exists(My.ApplicationSetting.DirectoryDownload()) Then
            Directory.CreateDirectory(My.ApplicationSetting.DirectoryDownload())
        End If

        If Not Directory.Exists(My.ApplicationSetting.DirectoryAggiornamento()) Then
            Directory.CreateDirectory(My.ApplicationSetting.DirectoryAggiornamento())
        End If

        If Not Directory.Exists(My.ApplicationSetting.DirectorySetup()) Then
            Directory.CreateDirectory(My.ApplicationSetting.DirectorySetup())
        End If

    End Sub

    Private Function GetWorkingFolder() As String
        ' E.g. the local application data folder, a backslash, then the executing assembly's
        ' simple name.
        Return String.Format("{0}\{1}", Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), Assembly.GetExecutingAssembly().GetName().Name)
    End Function

    Public Function GetVersioneXml(ByVal FileCfg As String) As String

        Try
            Dim XmlDoc As New Xml.XmlDocument
            ' A missing file or malformed XML throws and ends in an empty string.
            XmlDoc.Load(FileCfg)
            'Per la gestione dei commenti posso aver anche piu di un nodo
            Dim Node As Xml.XmlNode = XmlDoc.ChildNodes(XmlDoc.ChildNodes.Count - 1)
            Dim Versione As String
            ' Reads the text of versione/garritroupdate.zip under the root element.
            Versione = Node.SelectSingleNode(String.Format("versione/{0}", pcstZipAppUpdate)).InnerText
            Return Versione
        Catch
            ' Also reached when the versione node or the zip-name child is absent, because
            ' SelectSingleNode then returns Nothing.
            Return String.Empty
        End Try

    End Function

    Friend Sub DisableCloseButton(ByVal Form As Form, ByVal Cp As CreateParams)
        Dim hWnd As New Runtime.InteropServices.HandleRef(Nothing, Form.Handle)
        ' Sets bit &H200 in the passed CreateParams, which the caller also sees since it is a
        ' reference type. It then writes the style to the window class, so every window of that
        ' class is affected, not just this form.
        Cp.ClassStyle = Cp.ClassStyle Or &H200
        SetClassLong(hWnd, ClassLongFlags.GCL_STYLE, New IntPtr(Cp.ClassStyle))
    End Sub

    Friend Sub EnableCloseButton(ByVal Form As Form, ByVal Cp As CreateParams)
        Dim hWnd As New Runtime.InteropServices.HandleRef(Nothing, Form.Handle)
        ' Clears the same &H200 bit and writes the style back to the window class.
        Cp.ClassStyle = Cp.ClassStyle And Not &H200
        SetClassLong(hWnd, ClassLongFlags.GCL_STYLE, New IntPtr(Cp.ClassStyle))
    End Sub

    Public Function CheckUpdate(ByVal Handler As Global.PRIRORIO.WebUpdate.frmWebUpdate.Change_Attivita_Handler) As frmWebUpdate

        ' Works on the default frmWebUpdate instance. The handler is attached before the form
        ' shows and the update starts, so it sees every Change_Attivita from the beginning. Each
        ' call attaches it again, so repeated calls deliver each event once per attachment.
        AddHandler frmWebUpdate.Change_Attivita, Handler
        frmWebUpdate.Show()
        frmWebUpdate.StartAutomaticUpdate()
        Return frmWebUpdate

    End Function

End Module
End Namespace
