' Static helpers around License: reading the cached license, failing when it is invalid,
' converting dates to and from year-month-day text, verifying a DSA signature, RSA-encrypting
' license text, and applying an activation key. ParseKeyIntoLicense drives activation. It fills
' the license fields and calls Revalidate, which reaches VerifySignature. It saves only when the
' result is valid, and builds a plain-text report along the way.
Imports System.Web.Caching
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Common.Settings
Imports DotNetNuke.Services.Localization
Imports System.Text

Namespace Licensing
  Friend Class LicenseController

    Public Shared Function GetCurrentLicense() As License
      Return License.GetLicense()
    End Function

    ''' <summary>
    ''' Must stay equal to License.CacheKey, since both address the same cached instance.
    ''' </summary>
    Friend Shared Function CacheKey() As String
      Return "DMXDocViewLicense"
    End Function

    Public Shared Sub CheckLicense()
      ' Both calls go through the cache, so the message comes from the same shared instance.
      If Not GetCurrentLicense().IsValid Then
        Throw New Exception(GetCurrentLicense().StatusMessage)
      End If
    End Sub

    Public Shared Function DateToString(ByVal xDate As DateTime) As String
      ' Month and day are zero-padded while the year is not; for example, month 3 and day 7 give
      ' "-03-07".
      Return xDate.Year.ToString & "-" & xDate.Month.ToString("00") & "-" & xDate.Day.ToString("00")
    End Function

    Public Shared Function DateParse(ByVal xDate As String) As DateTime
      Dim dtValue As New DateTime
      ' Reads fixed positions (characters 1-4 year, 6-7 month, 9-10 day) and ignores the
      ' separators. Short or non-numeric text throws.
      dtValue = DateSerial(Integer.Parse(Left(xDate, 4)), Integer.Parse(Mid(xDate, 6, 2)), Integer.Parse(Mid(xDate, 9, 2)))
      Return dtValue
    End Function


    Friend Shared Function VerifySignature(ByVal Data As String, ByVal Signature As String) As Boolean
      Dim rsa As System.Security.Cryptography.DSACryptoServiceProvider

      Dim strKey As String
      strKey = "<DSAKeyValue><P>xiufDN+iwQCta8R9G81DNO+kqneeY9Wmzm9BlSrLBN44EGeDxztzQ9r1N+55VuQvBTSrSMviMjFQlQoxlLl7Ic7hRirfsd4818iiNuRP9d4OZqgKOubNflb5/gY7fTY9kO0AzvUPyLUMfCf+EmUXvPrUqdIHjJcxdsiSzEkOqFU=</P><Q>gheHLl0vjkIrMd5d8aLMPO+O92k=</Q><G>HC/WKXdyBMSTweQWvPqTB9gdWbZSSbmrettafpzDfQ5UP2uNviygF2VMaVDGtyZxtPt6zPVHXzZFYzRkgGu9wjAUnRh5GbQBCsEjCJ1PIRrQQrPebCRO52ymKXCPUeF8Q8Ct3D8DyJZC6XVv2UwOHe2wuvOfqHGlllhL4Llhl20=</G><Y>SfJ/+JGh8gDqvEAmc5vOAFPLjUYZvWIAHgBCTwFPsHylSZHdNd6rqYYNYPQEx/JLexbSR+WH+v7uEqAJiLQ1g37pRbUvx1nhHq3PcPKSRB67/NzcVPCBX+7YBF9zYt/LcylVQiFEol/NK7ETtmHuLzzrM+8EpRcmz8ARpt+y3fk=</Y><J>AAAAAYX3sPuGZgh0AL4hrL4ZUmR/ckPcHW8Lt+1r+c2osonL7Unqds5dHHKXgm/1FIzpcX4sD4BHS53hMpEDUapgSeky0GaleAuWUII52lRRSpDpf4viCL/XOIG4tIy94136KRJCBrMsDLg4QfNPNA==</J><Seed>PD06VPzU9aHBn4iSzYr7sF7ewOc=</Seed><PgenCounter>Dw==</PgenCounter></DSAKeyValue>"

      ' Up to four constructions are tried, each later one changing only the CSP flags. The first
      ' that loads the public key is used, and if all fail, rsa stays Nothing.
      Try
        rsa = New System.Security.Cryptography.DSACryptoServiceProvider
        rsa.FromXmlString(strKey)
      Catch ex As Exception
        rsa = Nothing
      End Try

      If rsa Is Nothing Then
        Try
          Dim param As New System.Security.Cryptography.CspParameters
          param.Flags = Security.Cryptography.CspProviderFlags.UseMachineKeyStore
          rsa = New System.Security.Cryptography.DSACryptoServiceProvider(param)
          rsa.FromXmlString(strKey)
        Catch ex As Exception
          rsa = Nothing
        End Try
      End If

      If rsa Is Nothing Then
        Try
          Dim param As New System.Security.Cryptography.CspParameters
          param.Flags = Security.Cryptography.CspProviderFlags.UseDefaultKeyContainer
          rsa = New System.Security.Cryptography.DSACryptoServiceProvider(param)
          rsa.FromXmlString(strKey)
        Catch ex As Exception
          rsa = Nothing
        End Try
      End If

      If rsa Is Nothing Then
        Try
          Dim param As New System.Security.Cryptography.CspParameters
          param.Flags = Security.Cryptography.CspProviderFlags.UseExistingKey
          rsa = New System.Security.Cryptography.DSACryptoServiceProvider(param)
          rsa.FromXmlString(strKey)
        Catch ex As Exception
          rsa = Nothing
        End Try
      End If

      Dim encoding As UnicodeEncoding = New UnicodeEncoding()
      Dim content() As Byte
      ' Decoding sits outside any Try, so a malformed Base64 signature throws to the caller
      ' instead of returning False.
      Dim sig As Byte() = Convert.FromBase64String(Signature)
      ' The verified bytes are the UTF-16 encoding of the text returned by Hash.ComputeHash, not
      ' the raw data, so the signer must sign the same bytes.
      content = encoding.GetBytes(Hash.ComputeHash(Data))

      Try
        ' If every construction failed, the call on Nothing throws here and is reported as False.
        Return rsa.VerifyData(content, sig)
      Catch ex As Exception
        Return False
      End Try

    End Function

    Friend Shared Function Encrypt(ByVal plainText As String) As String
      Dim strKey As String = "<RSAKeyValue><Modulus>wJbSKQJXqpsHypDqGnIRHB6lUM+S51JxIZkzUZEpj64TvehrZAQAhaa8aBGYZaa3K4BWD5psPbkUbSnZ2GWNUBxBECjItJRQ3tfFcQq7zImOk3rBdCgfTH8SAASZwTZtuNPG6asCiHZquNNaX6Oo4ROMm5wz079fUkYDZM8+VFU=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"
      ' On success the ciphertext is returned as hex. On failure the plain text comes back
      ' unchanged.
      Dim c As New Cryptographer(Cryptographer.Algorithm.RSA, strKey, Cryptographer.EncodingType.HEX)

      If c.EncryptString(plainText) Then
        Return c.Content
      Else
        Return plainText
      End If
    End Function

    Public Shared Sub ParseKeyIntoLicense(ByRef lic As License, ByRef report As String, ByVal ActKey As String)
      report = ""
      ' Input that does not start with "[" is echoed as the report and leaves the license
      ' untouched.
      If Not ActKey.StartsWith("[") Then
        report = ActKey
      Else
        ' Removing every "[" and splitting on "]" turns "[a][b][c][d]" into a, b, c, d and a
        ' trailing empty item. A missing part throws on indexing and stops with a report, but
        ' fields assigned before that point stay on the license.
        ActKey = ActKey.Replace("[", "")
        Dim actKeyParts As String() = ActKey.Split("]"c)

        Try
          lic.Expires = actKeyParts(0)
        Catch ex As Exception
          report = "Expiry date could not be parsed"
          Return
        End Try
        report &= "Expires: " & lic.ExpiresDate.ToString("D") & vbCrLf

        Try
          lic.ServiceUntil = actKeyParts(1)
        Catch ex As Exception
          report = "Service date could not be parsed"
          Return
        End Try
        report &= "Service Until: " & lic.ServiceUntilDate.ToString("D") & vbCrLf

        Try
          ' Non-numeric portal text fails here just as a missing part does.
          lic.MaxPortals = Integer.Parse(actKeyParts(2))
        Catch ex As Exception
          report = "Portals could not be parsed"
          Return
        End Try
        report &= "Max Portals: " & lic.MaxPortals.ToString & vbCrLf

        Try
          lic.Signature = actKeyParts(3)
        Catch ex As Exception
          report = "Could not find singature"
          Return
        End Try
        report &= "Activation Key: " & lic.Signature & vbCrLf

        ' Recomputes every flag, including the signature check, with the newly assigned values.
        lic.Revalidate()

        If lic.IsValid() Then
          report &= "Activation key checks out" & vbCrLf

          Try
            ' The license is persisted and re-cached only when valid. A save failure appends a
            ' localized message built from the exception's message and stack trace.
            lic.UpdateSettings()
            report &= "License saved to disk" & vbCrLf
          Catch ex As Exception
            report &= String.Format(Localization.GetString("LicenseSave.Error", "DesktopModules/Welnovel/DMX/Admin/App_LocalResources/License"), ex.Message, ex.StackTrace())
          End Try
        Else
          report &= "Activation key fails to checks out" & vbCrLf
        End If
      End If
    End Sub
  End Class
End Namespace
