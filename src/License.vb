' Checks the application's license file during requests. LicenseXmlDoc loads and caches the XML;
' Verified checks a DSA signature over the base64 details, matches the licensed host against the
' request host, and compares the expiry with today's UTC date. Each failure stores a coded message
' in the shared _NotValidReason field, which NotValidReason returns with the request host added
' when a request exists. GetLicensedDomain and GetExpiryDate read single detail fields without
' checking the signature.
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml
Imports System.Web
Imports SpotAFault.My.Resources

Friend NotInheritable Class License

    Private Sub New()
        ' no public instantiation
    End Sub

    ''' <summary>
    ''' Shared by all callers. It starts as the generic text and each failure overwrites it, but a
    ''' later passing check does not reset it, so it keeps the most recent failure.
    ''' </summary>
    Private Shared _NotValidReason As String = LicenseNotValidText.Replace("{0}", LogSettings.ApplicationName)
    Friend Shared ReadOnly Property NotValidReason As String
        Get
            If Helper.CurrentRequest IsNot Nothing AndAlso Helper.CurrentRequest.Url IsNot Nothing Then
                Return _NotValidReason & LicenseDomain.Replace("{0}", Helper.CurrentRequest.Url.Host)
            Else
                Return _NotValidReason
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns True when there is no request or the client is loopback. Any exception, such as an
    ''' unparseable client address, bad base64 or fewer than three detail fields, ends in the final
    ''' Catch and returns False.
    ''' </summary>
    Friend Shared Function Verified() As Boolean

        Try
            ' Never expire for localhost
            If Helper.CurrentRequest Is Nothing OrElse System.Net.IPAddress.IsLoopback(System.Net.IPAddress.Parse(Helper.CurrentRequest.UserHostAddress)) Then
                Return True
            End If

            Dim LicenseXml As XmlDocument = LicenseXmlDoc()
            If LicenseXml Is Nothing Then Return False

            ' Get the details and signature
            Dim ColDetails As XmlElement = LicenseXml.DocumentElement.SelectSingleNode("details")
            Dim ColSignature As XmlElement = LicenseXml.DocumentElement.SelectSingleNode("signature")

            ' Valid configuration?
            If ColDetails Is Nothing OrElse ColSignature Is Nothing Then
                _NotValidReason = LicenseNoLicense.Replace("{0}", "111")
                Return False
            End If

            Dim DetailsText As String = ColDetails.InnerXml
            ' Clear text format: "1.0.0.0,domain.com,20399101"
            Dim Details As String() = ClearText(DetailsText)

            ' Key info
            Dim CigarText As String = Helper.GetCigar()
            ' The signature is checked against a SHA-1 hash of the UTF-8 bytes of the details
            ' element's inner XML, so any change to that text fails the check with code 112.
            Dim DSA As New DSACryptoServiceProvider(512)
            DSA.FromXmlString(CigarText)

            ' Signature
            Dim SigBytes As Byte() = SHA1.Create().ComputeHash(System.Text.Encoding.UTF8.GetBytes(ColDetails.InnerXml))

            Dim LicenseSignatureText As String = ColSignature.InnerText
            Dim SigData As Byte() = Convert.FromBase64String(LicenseSignatureText)

            ' Invalid signature?
            If Not DSA.VerifySignature(SigBytes, SigData) Then
                _NotValidReason = LicenseNoLicense.Replace("{0}", "112")
                Return False
            End If

            ' Domain
            Dim LicensedDomainRule As String = Details(DetailTypes.Host)
            ' The licensed host is inserted unescaped into HostRegexPattern, so its characters are
            ' read as regex syntax; the match ignores case.
            Dim DomainRegexTest As String = HostRegexPattern.Replace("{0}", LicensedDomainRule)

            ' Current domain
            Dim Domain As String = Helper.CurrentRequest.Url.Host

            If Not System.Text.RegularExpressions.Regex.IsMatch(Domain, DomainRegexTest, System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                _NotValidReason = LicenseNoLicense.Replace("{0}", "113 - " & Domain)
                Return False
            End If

            ' Expiry
            Dim ColExpiry As DateTime = Date.MaxValue
            Dim ExpiryText As String = Details(DetailTypes.ExpiryDate)
            ' "Safer (e.g. for edge cases) is to use XmlConvert.ToDateTime(dateString, XmlDateTimeSerializationMode.Utc). This also ensures that any date time you convert in this way will be correctly round-tripped through XmlConvert.ToString."
            Try
                ' If this raises ArgumentException, ColExpiry stays Date.MaxValue and the expiry
                ' check is skipped; other exceptions reach the outer Catch.
                ColExpiry = XmlConvert.ToDateTime(ExpiryText, XmlDateTimeSerializationMode.Utc)
            Catch ex As ArgumentException
                ' keep going because expiry date may not be required
            End Try

            If ColExpiry <> Date.MaxValue Then

                ' The comparison uses today's UTC date at midnight, so an expiry of day D already
                ' fails on D itself; the license is valid only through the day before.
                If ColExpiry <= DateTime.UtcNow.Date Then
                    _NotValidReason = LicenseNoLicense.Replace("{0}", "114 - " & ColExpiry.ToString("yyyyMMdd", LogSettings.DefaultCulture))
                    Return False
                End If

            End If

            Return True

        Catch ex As Exception
            ex.Data.Add("code", "115")
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Caches the loaded document for 60 seconds absolute, with a file dependency so editing the
    ''' file evicts it early. A missing file (101) or malformed XML (102) sets the reason and
    ''' returns Nothing; other load errors propagate.
    ''' </summary>
    Private Shared Function LicenseXmlDoc() As XmlDocument
        Dim _LicenseXml As New XmlDocument

        Try

            Dim CacheKey As String = CacheItemsPrefix & "License"
            If HttpRuntime.Cache(CacheKey) Is Nothing Then

                Dim CacheDuration As Integer = 60
                Dim LicensePath As String = Helper.PathInfo(PathInfoTypes.License)
                _LicenseXml.Load(LicensePath)
                HttpRuntime.Cache.Insert(CacheKey, _LicenseXml, New Caching.CacheDependency(LicensePath), DateTime.Now.AddSeconds(CacheDuration), TimeSpan.Zero)
                Return _LicenseXml

            Else
                Return DirectCast(HttpRuntime.Cache(CacheKey), XmlDocument)
            End If

        Catch ex As System.IO.FileNotFoundException
            _NotValidReason = LicenseNoLicense.Replace("{0}", "101")
            Return Nothing
        Catch ex As Xml.XmlException
            _NotValidReason = LicenseNoLicense.Replace("{0}", "102")
            Return Nothing
        End Try
    End Function

    Friend Shared Function GetLicensedDomain() As String
        Dim LicenseXml As XmlDocument = LicenseXmlDoc()
        If LicenseXml Is Nothing Then Return String.Empty
        ' Get the details and signature
        Dim ColDetails As XmlElement = LicenseXml.DocumentElement.SelectSingleNode("details")
        If ColDetails Is Nothing Then Return String.Empty
        ' There is no exception handling here, so invalid base64 or fewer than two fields throws
        ' to the caller.
        Return ClearText(ColDetails.InnerText)(DetailTypes.Host)
    End Function

    Friend Shared Function GetExpiryDate() As Date

        Dim Expiry As New Date

        Dim LicenseXml As XmlDocument = LicenseXmlDoc()
        If LicenseXml Is Nothing Then Return Date.MinValue
        ' Get the details and signature
        Dim ColDetails As XmlElement = LicenseXml.DocumentElement.SelectSingleNode("details")
        If ColDetails Is Nothing Then Return Date.MinValue
        Dim ExpiryDate As String = ClearText(ColDetails.InnerText)(DetailTypes.ExpiryDate)

        ' Date.MinValue stands for a missing document, missing details or a date TryParse cannot
        ' read with the invariant culture.
        If ColDetails IsNot Nothing AndAlso DateTime.TryParse(ExpiryDate, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, Expiry) Then
            Return Expiry
        Else
            Return Date.MinValue
        End If

    End Function

#Region " Helper methods "

    ''' <summary>
    ''' Field positions in the comma-separated details: 0 version, 1 host, 2 expiry date.
    ''' </summary>
    Private Enum DetailTypes As Integer
        Version
        Host
        ExpiryDate
    End Enum

    ''' <summary>
    ''' Decodes base64 to UTF-8 text and splits on commas, so a field containing a comma shifts
    ''' every later position.
    ''' </summary>
    Private Shared Function ClearText(ByVal b64 As String) As String()
        Dim encodedDataAsBytes As Byte() = Convert.FromBase64String(b64)
        Dim returnValue As String = Encoding.UTF8.GetString(encodedDataAsBytes)
        Return returnValue.Split(","c)
    End Function

#End Region

End Class
