''' <summary>
''' The server's own license level, as ServiceSupport.LicenseType reports it and as certificates
''' carry it in ServerLicenseLevel. Unlicensed is 0, so a level above zero means some license.
''' </summary>
Public Enum LicenseTypes
    Unlicensed
    Singleuser
    Full
    Demo
End Enum

''' <summary>
''' The license server's own license. It would be a certificate for the product DLS20Server (full)
''' or DLS20SingleServer (single application), issued by the maker against the maker's licensing
''' resource and kept in ServerLicenseCertificates. Neither the resource nor such a certificate is
''' part of this server, so it is unlicensed: every check refuses and no install can succeed.
''' </summary>
Friend Class LicenseEngine

    ''' <summary>
    ''' The server's database is where an issued certificate would be kept; there is none to read.
    ''' </summary>
    Friend Sub New(ByVal ConnectionString As String, ByVal ConnectionType As ConnectionKind)
    End Sub

    ''' <summary>
    ''' Throws ServerUnlicensed: there is no server license to validate.
    ''' </summary>
    Friend Sub ValidateLicense()
        Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.ServerUnlicensed)
    End Sub

    ''' <summary>
    ''' The number of applications allowed comes from the server license, so without one this
    ''' refuses like ValidateLicense.
    ''' </summary>
    Friend Sub ValidateApplicationCount()
        ValidateLicense()
    End Sub

    Friend ReadOnly Property IsFullyLicensed() As Boolean
        Get
            Return False
        End Get
    End Property

    Friend ReadOnly Property IsDemoLicensed() As Boolean
        Get
            Return False
        End Get
    End Property

    Friend ReadOnly Property LicenseType() As LicenseTypes
        Get
            Return LicenseTypes.Unlicensed
        End Get
    End Property

    ''' <summary>
    ''' Installing the server license needs the maker's licensing resource for the product, which is
    ''' not in this assembly, so the code is refused as belonging to no known product.
    ''' </summary>
    Friend Function InstallLicense(ByVal AlternatePath As String, ByVal InstallationCode As String, ByVal SingleApplication As Boolean) As InstallErrorResults
        ServiceSupport.ReportError("No licensing resource for " & If(SingleApplication, ClientLicense.SingleServerProductName, ClientLicense.DefaultProductName) & ": server license not installed", TraceLevel.Error)
        Return InstallErrorResults.NoSuchApplication
    End Function

    ''' <summary>
    ''' The domains a server license names. Without a license the list is empty.
    ''' </summary>
    Friend Function GetLicensedDomains() As XElement
        Return New XElement(XName.Get("licenseddomains"))
    End Function

End Class
