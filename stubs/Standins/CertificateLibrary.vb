' Stand-in for the commercial certificate and PDF component library that Seleccion_Firma imports,
' which no registry serves. Only the members that Seleccion_Firma calls. It is not the licensed
' library and checks no licence. The certificate stores are read through .NET's X509Store.
Imports System.Security.Cryptography.X509Certificates

Namespace SBUtils
    Public Module Utils
        Public Property LicenseKey As String

        Public Sub SetLicenseKey(aKey As String)
            LicenseKey = aKey
        End Sub
    End Module
End Namespace

Namespace SBPDF
    Public Module PDF
        ' Nothing to prepare here.
        Public Sub Initialize()
        End Sub
    End Module
End Namespace

Namespace SBPDFSecurity
    Public Module PDFSecurity
        ' Nothing to prepare here.
        Public Sub Initialize()
        End Sub
    End Module
End Namespace

Namespace SBX509
    Public Class TElSubjectName
        Public Property CommonName As String
    End Class

    Public Class TElX509Certificate
        Public Property ValidTo As Date
        Public Property SubjectName As New TElSubjectName
    End Class
End Namespace

Namespace SBWinCertStorage
    ''' <summary>The names of the current user's stores to read; they are read when EndUpdate runs.</summary>
    Public Class TElSystemStores
        Private ReadOnly pNombres As New List(Of String)
        Private ReadOnly pAlmacen As TElWinCertStorage

        Friend Sub New(aAlmacen As TElWinCertStorage)
            pAlmacen = aAlmacen
        End Sub

        Public Sub BeginUpdate()
        End Sub

        Public Sub Clear()
            pNombres.Clear()
        End Sub

        Public Sub Add(aNombre As String)
            pNombres.Add(aNombre)
        End Sub

        Public Sub EndUpdate()
            pAlmacen.Lee(pNombres)
        End Sub
    End Class

    Public Class TElWinCertStorage
        Private ReadOnly pCertificados As New List(Of SBX509.TElX509Certificate)

        Public ReadOnly Property SystemStores As TElSystemStores

        Public Sub New()
            SystemStores = New TElSystemStores(Me)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return pCertificados.Count
            End Get
        End Property

        Public ReadOnly Property Certificates(aIndice As Integer) As SBX509.TElX509Certificate
            Get
                Return pCertificados(aIndice)
            End Get
        End Property

        Friend Sub Lee(aNombres As IEnumerable(Of String))
            pCertificados.Clear()
            For Each sNombre As String In aNombres
                ' Windows' store names take no case; Mono's are folders named as StoreName's members.
                Dim lNombre As StoreName
                Dim oStore As X509Store = If([Enum].TryParse(sNombre, True, lNombre), New X509Store(lNombre, StoreLocation.CurrentUser), New X509Store(sNombre, StoreLocation.CurrentUser))
                oStore.Open(OpenFlags.ReadOnly)
                For Each oCert As X509Certificate2 In oStore.Certificates
                    Dim oCertificado As New SBX509.TElX509Certificate With {.ValidTo = oCert.NotAfter}
                    oCertificado.SubjectName.CommonName = oCert.GetNameInfo(X509NameType.SimpleName, False)
                    pCertificados.Add(oCertificado)
                Next
                oStore.Close()
            Next
        End Sub
    End Class
End Namespace
