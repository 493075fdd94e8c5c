' Reads and drives Windows Installer through its COM automation object. It finds an installed
' product, reports its version and install source, and installs a new package or patch for it.
' Each lookup scans every registered product code and keeps those whose installed name matches. It
' then opens a session on each of these and accepts the first whose UpgradeCode property equals
' the given code. The install routines use the install-source lookup to decide where the package
' file should sit before handing it to the installer, and every function creates its own installer
' object, so no state is shared between calls.
Imports System.IO
Imports System.Runtime.InteropServices.ComTypes
Imports WindowsInstaller

Namespace PRIRORIO.WebUpdate
<Global.Microsoft.VisualBasic.HideModuleName()>
Public Module WI

    ''' <summary>
    ''' Expands environment variables and removes one trailing backslash, e.g. "C:\Setup\" becomes
    ''' "C:\Setup"; a doubled backslash loses only the last one.
    ''' </summary>
    Private Function NormalizzaPercorso(ByVal Percorso As String) As String
        Dim X As String = Environment.ExpandEnvironmentVariables(Percorso)
        If Right$(X, 1) = "\" Then
            Return Left$(X, Len(X) - 1)
        End If
        Return X
    End Function

    'InstalledProductName e' il DisplayName in ARP (senza versione se configurato).
    'MWI non espone la versione se non grazie al nome del prodotto installato.

    Public Function GetMWIInstalledProductVersion(ByVal InstalledProductName As String, ByVal UpdateCode As String, Optional ByVal StringaEstesa As Boolean = True) As String

        ' Returns the version of the first product matching both name and upgrade code, or an
        ' empty string when none matches or the installer object cannot be created.
        Try

            Dim MWI As WindowsInstaller.Installer = CreateObject("WindowsInstaller.Installer")
            ' Imposta UI level  
            MWI.UILevel = MsiUILevel.msiUILevelNone
            Dim PrdCode As String
            Dim PrdName As String
            Dim Version() As String
            For I As Integer = 0 To MWI.Products.Count - 1
                ' Per-product errors are swallowed so the scan moves on to the next product, e.g.
                ' a session that cannot be opened or a version with fewer than three parts.
                Try
                    '{41750000-021D-0000-0000-0000000FF1CE}
                    PrdCode = MWI.Products.Item(I)
                    PrdName = MWI.ProductInfo(PrdCode, "InstalledProductName")
                    If PrdName = InstalledProductName Then
                        Dim sessione As Session = MWI.OpenProduct(PrdCode)
                        If sessione IsNot Nothing Then
                            ' Name alone is not enough: the session's UpgradeCode must also equal
                            ' the given code, which separates products that share a display name.
                            If sessione.ProductProperty("UpgradeCode") = UpdateCode Then
                                Version = MWI.ProductInfo(PrdCode, "VersionString").Split(".")
                                ' The extended form pads major, minor and build to four digits and
                                ' puts 0000 in third place, e.g. VersionString 1.2.345 gives
                                ' 0001.0002.0000.0345; any parts past the third are dropped.
                                If StringaEstesa Then
                                    'la versione oscura ha sempre la revision nella build
                                    Return String.Format(
                                        "{0}.{1}.0000.{2}",
                                        Integer.Parse(Version(0)).ToString("0000"),
                                        Integer.Parse(Version(1)).ToString("0000"),
                                        Integer.Parse(Version(2)).ToString("0000"))
                                Else
                                    ' The short form rejoins the parts unchanged, e.g. 1.2.345.
                                    Return String.Join(".", Version)
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next
            ' Reached when no product matched both the name and the upgrade code.
            Return String.Empty

        Catch
            Return String.Empty
        End Try

    End Function

    Public Function GetMWIInstalledProductInstallSource(ByVal InstalledProductName As String, ByVal UpdateCode As String) As String

        ' Same scan as the version lookup but with no per-product Try, so one failing product
        ' aborts the whole scan and yields an empty string.
        Try

            Dim MWI As WindowsInstaller.Installer = CreateObject("WindowsInstaller.Installer")
            ' Imposta UI level  
            MWI.UILevel = MsiUILevel.msiUILevelNone
            Dim PrdCode As String
            Dim PrdName As String
            For I As Integer = 0 To MWI.Products.Count - 1
                '{41750000-021D-0000-0000-0000000FF1CE}
                PrdCode = MWI.Products.Item(I)
                PrdName = MWI.ProductInfo(PrdCode, "InstalledProductName")
                If PrdName = InstalledProductName Then
                    Dim sessione As Session = MWI.OpenProduct(PrdCode)
                    If sessione IsNot Nothing Then
                        If sessione.ProductProperty("UpgradeCode") = UpdateCode Then
                            ' The folder the product was installed from, returned expanded and
                            ' without a trailing backslash so callers can append "\" and a file
                            ' name.
                            Return NormalizzaPercorso(MWI.ProductInfo(PrdCode, "InstallSource"))
                        End If
                    End If
                End If
            Next
            Return String.Empty

        Catch
            Return String.Empty
        End Try

    End Function

    Public Function InstallaAggiornamento(ByVal InstalledProductName As String, ByVal UpdateCode As String, ByVal PackagePath As String) As Boolean

        Try
            ' An empty result means the product was not found; in that case, or when the folder no
            ' longer exists, the package is installed from where it currently is.
            Dim MsiPath As String = GetMWIInstalledProductInstallSource(InstalledProductName, UpdateCode)

            If MsiPath.Length > 0 AndAlso Directory.Exists(MsiPath) Then
                MsiPath = MsiPath & "\" & Path.GetFileName(PackagePath)
                ' The package is copied into the install source only when a file of the same name
                ' is already there and the paths differ, replacing that file; if the copy fails,
                ' installation proceeds from PackagePath.
                If MsiPath <> PackagePath AndAlso File.Exists(MsiPath) Then
                    Try
                        File.Copy(PackagePath, MsiPath, True)
                    Catch
                        MsiPath = PackagePath
                    End Try
                Else
                    MsiPath = PackagePath
                End If
            Else
                MsiPath = PackagePath
            End If

            Dim MWI As WindowsInstaller.Installer = CreateObject("WindowsInstaller.Installer")
            ' Imposta UI level  
            MWI.UILevel = MsiUILevel.msiUILevelBasic + MsiUILevel.msiUILevelHideCancel + MsiUILevel.msiUILevelProgressOnly
            ' The level set above is 3 + 32 + 64 = 99, a basic progress-only UI without Cancel;
            ' the empty string passes no extra properties to InstallProduct.
            Dim sWIPar As String = String.Empty
            MWI.InstallProduct(MsiPath, sWIPar)
            Return True

        Catch ex As Exception
            ' Any failure, including the installer rejecting the package, is shown in a message
            ' box titled with the application title and turned into False.
            MessageBox.Show(ex.Message, My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

    End Function

    Public Function InstallaPatch(ByVal InstalledProductName As String, ByVal UpdateCode As String, ByVal PackagePath As String) As Boolean

        Try

            ' The patch is copied into the install source first, unless it already sits there. Any
            ' failure, including the copy, returns False with no message.
            Dim MsiPath As String = GetMWIInstalledProductInstallSource(InstalledProductName, UpdateCode) & "\" & Path.GetFileName(PackagePath)
            If MsiPath <> PackagePath Then File.Copy(PackagePath, MsiPath, True)

            Dim MWI As WindowsInstaller.Installer = CreateObject("WindowsInstaller.Installer")
            ' Imposta UI level  
            MWI.UILevel = MsiUILevel.msiUILevelBasic + MsiUILevel.msiUILevelHideCancel + MsiUILevel.msiUILevelProgressOnly
            ' No install package is given, so the patch targets the installed product; the command
            ' line asks for all features to be reinstalled in the stated mode. True only means the
            ' call returned without an exception.
            MWI.ApplyPatch(MsiPath, Nothing, MsiInstallType.msiInstallTypeDefault, "REINSTALL=ALL REINSTALLMODE=emus")
            Return True

        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' True when the matching product's cached package file, InstallSource plus PackageName, exists
    ''' on disk; a matching product without the file does not stop the scan.
    ''' </summary>
    Public Function IsMWIProductPackagePresent(ByVal InstalledProductName As String, ByVal UpdateCode As String) As Boolean

        Try

            Dim MWI As WindowsInstaller.Installer = CreateObject("WindowsInstaller.Installer")
            ' Imposta UI level  
            MWI.UILevel = MsiUILevel.msiUILevelNone
            Dim PrdCode As String
            Dim PrdName As String
            For I As Integer = 0 To MWI.Products.Count - 1
                '{41750000-021D-0000-0000-0000000FF1CE}
                PrdCode = MWI.Products.Item(I)
                PrdName = MWI.ProductInfo(PrdCode, "InstalledProductName")
                If PrdName = InstalledProductName Then
                    Dim sessione As Session = MWI.OpenProduct(PrdCode)
                    If sessione IsNot Nothing Then
                        If sessione.ProductProperty("UpgradeCode") = UpdateCode Then
                            Dim PackageName As String = MWI.ProductInfo(PrdCode, "PackageName")
                            ' E.g. an InstallSource of "C:\Setup\" and a PackageName of "app.msi"
                            ' are checked as "C:\Setup\app.msi".
                            If File.Exists(String.Format("{0}\{1}", NormalizzaPercorso(MWI.ProductInfo(PrdCode, "InstallSource")), PackageName)) Then
                                Return True
                            End If
                        End If
                    End If
                End If
            Next
            Return False

        Catch
            ' Any COM or file-system error answers False instead of propagating.
            Return False
        End Try

    End Function

End Module
End Namespace
