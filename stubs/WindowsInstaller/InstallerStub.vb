' Stand-in for Windows Installer's COM server ("WindowsInstaller.Installer"), which does not exist
' here: CreateObject finds this class by its ProgId beside the program. It reads the installed
' products from WindowsInstaller.products.xml beside this library, and InstallProduct and
' ApplyPatch only append what they were asked to WindowsInstaller.log there.
Imports System.IO
Imports System.Xml.Linq
Imports WindowsInstaller

<Runtime.InteropServices.ProgId("WindowsInstaller.Installer")>
Public Class InstallerStub
    Implements Installer

    Private ReadOnly mFolder As String = Path.GetDirectoryName(GetType(InstallerStub).Assembly.Location)

    Private Function Prodotti() As IEnumerable(Of XElement)
        Return XDocument.Load(Path.Combine(mFolder, "WindowsInstaller.products.xml")).Root.Elements("product")
    End Function

    Private Function Prodotto(ByVal ProductCode As String) As XElement
        Dim p As XElement = Prodotti().FirstOrDefault(Function(x) CStr(x.Attribute("code")) = ProductCode)
        ' An unknown product code raises ArgumentException here, while the real Windows Installer
        ' fails with a COM error for an unknown product.
        If p Is Nothing Then Throw New ArgumentException("Unknown product " & ProductCode)
        Return p
    End Function

    Private Sub Registra(ByVal Riga As String)
        File.AppendAllText(Path.Combine(mFolder, "WindowsInstaller.log"), Riga & Environment.NewLine)
    End Sub

    ''' <summary>
    ''' UILevel is only stored and never read by this stub, while the real installer uses it to
    ''' choose how much interface later installs show.
    ''' </summary>
    Public Property UILevel As MsiUILevel Implements Installer.UILevel

    Public ReadOnly Property Products As StringList Implements Installer.Products
        Get
            Return New ProductList(Prodotti().Select(Function(x) CStr(x.Attribute("code"))).ToList())
        End Get
    End Property

    Default Public ReadOnly Property ProductInfo(ByVal Product As String, ByVal Attribute As String) As String Implements Installer.ProductInfo
        Get
            Dim a As XAttribute = Prodotto(Product).Attribute(Attribute)
            If a Is Nothing Then Throw New ArgumentException("Unknown property " & Attribute)
            Return a.Value
        End Get
    End Property

    Public Function OpenProduct(ByVal ProductCode As String) As Session Implements Installer.OpenProduct
        Return New ProductSession(Prodotto(ProductCode))
    End Function

    Public Sub InstallProduct(ByVal PackagePath As String, Optional ByVal PropertyValues As String = "0") Implements Installer.InstallProduct
        Registra(String.Format("InstallProduct {0} {1}", PackagePath, PropertyValues))
    End Sub

    Public Sub ApplyPatch(ByVal PatchPackage As String, ByVal InstallPackage As String, ByVal InstallType As MsiInstallType, ByVal CommandLine As String) Implements Installer.ApplyPatch
        Registra(String.Format("ApplyPatch {0} {1} {2}", PatchPackage, CInt(InstallType), CommandLine))
    End Sub

    Private Class ProductSession
        Implements Session

        Private ReadOnly mProdotto As XElement

        Public Sub New(ByVal Prodotto As XElement)
            mProdotto = Prodotto
        End Sub

        Default Public ReadOnly Property ProductProperty(ByVal [Property] As String) As String Implements Session.ProductProperty
            Get
                Return If(CStr(mProdotto.Attribute([Property])), String.Empty)
            End Get
        End Property
    End Class

    Private Class ProductList
        Implements StringList

        Private ReadOnly mCodici As List(Of String)

        Public Sub New(ByVal Codici As List(Of String))
            mCodici = Codici
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Integer) As String Implements StringList.Item
            Get
                Return mCodici(Index)
            End Get
        End Property

        Public ReadOnly Property Count As Integer Implements StringList.Count
            Get
                Return mCodici.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mCodici.GetEnumerator()
        End Function
    End Class
End Class
