' Declares the few IDispatch interfaces and enums needed to script Windows Installer through its
' automation object: listing products, reading product info, opening a product session to read
' properties, installing a package and applying a patch. The objects come from CreateObject and
' are called by dispatch ID, so each DispId must match the automation server's member, while the
' declaration order of members does not matter.
Option Strict On
Option Explicit On

Imports System
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes

Namespace WindowsInstaller


<ComImport(), _
 Global.System.Runtime.InteropServices.InterfaceTypeAttribute(Global.System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch),  _
 Global.System.Runtime.InteropServices.Guid("000C1090-0000-0000-C000-000000000046")>  _
Public Interface Installer
    <DispId(3)>  _
    Function OpenProduct(<[In](), MarshalAs(UnmanagedType.BStr)> ByVal ProductCode As String) As <MarshalAs(UnmanagedType.Interface)> Session

    ''' <summary>
    ''' The Optional default "0" applies only when a caller omits the property string.
    ''' </summary>
    <DispId(8)>  _
    Sub InstallProduct(<[In](), MarshalAs(UnmanagedType.BStr)> ByVal PackagePath As String, <[In](), MarshalAs(UnmanagedType.BStr)> Optional ByVal PropertyValues As String = "0")
    ''' <summary>
    ''' Takes a base MsiUILevel plus added flag values such as HideCancel.
    ''' </summary>
    <DispId(6)>  _
    Property UILevel As MsiUILevel
    
    <DispId(22)>  _
    Sub ApplyPatch(<[In](), MarshalAs(UnmanagedType.BStr)> ByVal PatchPackage As String, <[In](), MarshalAs(UnmanagedType.BStr)> ByVal InstallPackage As String, <[In]()> ByVal InstallType As MsiInstallType, <[In](), MarshalAs(UnmanagedType.BStr)> ByVal CommandLine As String)
    ''' <summary>
    ''' Default property, so installer(product, attribute) reads the same value; WI asks for
    ''' InstalledProductName, VersionString, InstallSource and PackageName.
    ''' </summary>
    <DispId(18)>  _
    Default ReadOnly Property ProductInfo(<[In](), MarshalAs(UnmanagedType.BStr)> ByVal Product As String, <[In](), MarshalAs(UnmanagedType.BStr)> ByVal Attribute As String) As <MarshalAs(UnmanagedType.BStr)> String
   

    ''' <summary>
    ''' A StringList of product codes, indexed from 0 to Count - 1.
    ''' </summary>
    <DispId(35)>  _
    ReadOnly Property Products() As <MarshalAs(UnmanagedType.Interface)> StringList
   
End Interface

<ComImport(), _
 Global.System.Runtime.InteropServices.InterfaceTypeAttribute(Global.System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch),  _
 Global.System.Runtime.InteropServices.Guid("000C109E-0000-0000-C000-000000000046")>  _
Public Interface Session
   
    ''' <summary>
    ''' Reads a property of the opened product session, such as UpgradeCode.
    ''' </summary>
    <DispId(21)>  _
    Default ReadOnly Property ProductProperty(<[In](), MarshalAs(UnmanagedType.BStr)> ByVal [Property] As String) As <MarshalAs(UnmanagedType.BStr)> String
   
End Interface

<ComImport(), Global.System.Runtime.InteropServices.InterfaceTypeAttribute(Global.System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch), Global.System.Runtime.InteropServices.Guid("000C1095-0000-0000-C000-000000000046")> _
Public Interface StringList
    Inherits IEnumerable
    <DispId(0)> _
    Default ReadOnly Property Item(ByVal Index As Integer) As <MarshalAs(UnmanagedType.BStr)> String
    <DispId(1)> _
    ReadOnly Property Count() As Integer
End Interface


''' <summary>
''' The first six members take 0 to 5 implicitly; from 32 up each is a single bit meant to be added
''' to one base level, e.g. Basic 3 + ProgressOnly 64 = 67.
''' </summary>
Public Enum MsiUILevel
    msiUILevelNoChange
    msiUILevelDefault
    msiUILevelNone
    msiUILevelBasic
    msiUILevelReduced 
    msiUILevelFull 
    msiUILevelHideCancel = 32
    msiUILevelProgressOnly = 64
    msiUILevelEndDialog = 128
    msiUILevelSourceResOnly = 256
End Enum

''' <summary>
''' Passed to ApplyPatch; WI uses only the default, 0.
''' </summary>
Public Enum MsiInstallType
    msiInstallTypeDefault = 0
    msiInstallTypeNetworkImage = 1
    msiInstallTypeSingleInstance = 2
End Enum  

End Namespace 'WindowsInstaller
