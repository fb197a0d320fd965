Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Stand-in for the CAPICOM COM library (Windows only): the members EapTunnelHandler and the
''' service call, doing the work with System.Security.Cryptography.X509Certificates.
''' </summary>
Namespace CAPICOM

    Public Enum CAPICOM_CERT_INFO_TYPE
        CAPICOM_CERT_INFO_SUBJECT_SIMPLE_NAME = 0
    End Enum

    Public Enum CAPICOM_CHECK_FLAG
        CAPICOM_CHECK_TRUSTED_ROOT = 1
        CAPICOM_CHECK_TIME_VALIDITY = 2
        CAPICOM_CHECK_SIGNATURE_VALIDITY = 4
        CAPICOM_CHECK_ONLINE_REVOCATION_STATUS = 8
    End Enum

    Public Enum CAPICOM_STORE_LOCATION
        CAPICOM_LOCAL_MACHINE_STORE = 1
    End Enum

    Public Enum CAPICOM_ENCODING_TYPE
        CAPICOM_ENCODE_BASE64 = 0
    End Enum

    Public Enum CAPICOM_STORE_OPEN_MODE
        CAPICOM_STORE_OPEN_READ_ONLY = 0
    End Enum

    Public Class Certificate
        Friend Cert As X509Certificate2
        Private Status As New CertificateStatus(Me)

        ''' <summary>
        ''' Takes the certificate's DER bytes in Base64.
        ''' </summary>
        Public Sub Import(ByVal EncodedCertificate As String)
            Cert = New X509Certificate2(Convert.FromBase64String(EncodedCertificate))
        End Sub

        Public Function Export(ByVal EncodingType As CAPICOM_ENCODING_TYPE) As String
            Return Convert.ToBase64String(Cert.RawData)
        End Function

        Public Function GetInfo(ByVal InfoType As CAPICOM_CERT_INFO_TYPE) As String
            Return Cert.GetNameInfo(X509NameType.SimpleName, False)
        End Function

        Public ReadOnly Property IsValid() As CertificateStatus
            Get
                Return Status
            End Get
        End Property

        Public ReadOnly Property PrivateKey() As PrivateKey
            Get
                Return New PrivateKey(CType(Cert.PrivateKey, ICspAsymmetricAlgorithm).CspKeyContainerInfo)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Result builds the certificate's chain with the checks that CheckFlag names.
    ''' </summary>
    Public Class CertificateStatus
        Private Owner As Certificate
        Public CheckFlag As CAPICOM_CHECK_FLAG

        Friend Sub New(ByVal Certificate As Certificate)
            Owner = Certificate
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                ' The CAPICOM_CHECK_SIGNATURE_VALIDITY flag is never read here: X509Chain checks
                ' signatures whatever CheckFlag holds, whereas CAPICOM checks them only when that
                ' flag is set.
                Dim Chain As New X509Chain
                Chain.ChainPolicy.RevocationMode = X509RevocationMode.NoCheck
                If (CheckFlag And CAPICOM_CHECK_FLAG.CAPICOM_CHECK_ONLINE_REVOCATION_STATUS) <> 0 Then Chain.ChainPolicy.RevocationMode = X509RevocationMode.Online
                If (CheckFlag And CAPICOM_CHECK_FLAG.CAPICOM_CHECK_TRUSTED_ROOT) = 0 Then Chain.ChainPolicy.VerificationFlags = Chain.ChainPolicy.VerificationFlags Or X509VerificationFlags.AllowUnknownCertificateAuthority
                If (CheckFlag And CAPICOM_CHECK_FLAG.CAPICOM_CHECK_TIME_VALIDITY) = 0 Then Chain.ChainPolicy.VerificationFlags = Chain.ChainPolicy.VerificationFlags Or X509VerificationFlags.IgnoreNotTimeValid
                Return Chain.Build(Owner.Cert)
            End Get
        End Property
    End Class

    Public Class PrivateKey
        Public ProviderType As Integer
        Public ProviderName As String
        Public ContainerName As String

        Friend Sub New(ByVal Info As CspKeyContainerInfo)
            ProviderType = Info.ProviderType
            ProviderName = Info.ProviderName
            ContainerName = Info.KeyContainerName
        End Sub
    End Class

    Public Class Store
        Public Certificates As New Certificates

        Public Sub Open(ByVal Location As CAPICOM_STORE_LOCATION, ByVal Name As String, ByVal Mode As CAPICOM_STORE_OPEN_MODE)
            Dim X509 As New X509Store(Name, StoreLocation.LocalMachine)
            X509.Open(OpenFlags.ReadOnly)
            For Each Cert As X509Certificate2 In X509.Certificates
                Dim Item As New Certificate
                Item.Cert = Cert
                Certificates.List.Add(Item)
            Next
            X509.Close()
        End Sub
    End Class

    Public Class Certificates
        Friend List As New ArrayList

        Public ReadOnly Property Count() As Integer
            Get
                Return List.Count
            End Get
        End Property

        ''' <summary>
        ''' Index counts from 1.
        ''' </summary>
        Public ReadOnly Property Item(ByVal Index As Integer) As Certificate
            Get
                Return CType(List(Index - 1), Certificate)
            End Get
        End Property
    End Class

End Namespace
