''' <summary>
''' These tests build licences the way the library reads them, with the Encode helper, and feed them
''' to LorleRex. GetLicense must give back the stored fields and throw SerializationException for a
''' value type it does not allow. CheckLicense must return False when the file is missing, the
''' licence has expired, or the database or company does not match. The Crypt test pins the output
''' for one fixed input.
''' </summary>
Public Class LorleRexTests

    Private Shared ReadOnly Key() As Byte = {1, 2, 3, 4, 5, 6, 7, 8}

    ' A licence in the library's format: a SortedList serialized, written as hex, then encrypted with Crypt.
    Private Shared Function Encode(ByVal slLicense As SortedList) As String
        Dim stream As New MemoryStream()
        Call New BinaryFormatter().Serialize(stream, slLicense)
        ' The same Key array serves as both Crypt byte arguments; bytes {&H0A, &HFF} become "0AFF"
        ' once the dashes go.
        Return LorleRex.Crypt(Key, Key, BitConverter.ToString(stream.ToArray()).Replace("-", ""))
    End Function

    ' Always due in the past: no test makes a licence that CheckLicense accepts.
    Private Shared Function ExpiredLicense() As String
        ' "20200101" is after beforeDue (2019-06-01) and before Now.
        Return Encode(New SortedList From {{"DB_NAME", "ACME"}, {"COMPANY_NAME", "Rossi"}, {"DUE_DATE", "20200101"}})
    End Function

    <Fact>
    Public Sub CheckLicenseRefusesMissingFile()
        Dim missing As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Assert.False(New LorleRex().CheckLicense("ACME", New List(Of Object) From {"Rossi"}, Now, missing))
    End Sub

    <Fact>
    Public Sub CheckLicenseRefusesExpiredOtherDatabaseAndOtherCompany()
        Dim license As String = ExpiredLicense()
        Dim licenseFile As String = Path.GetTempFileName()
        ' Wraps the licence at character 30, the multi-line form that Program rejoins before
        ' decoding.
        File.WriteAllText(licenseFile, license.Substring(0, 30) & Environment.NewLine & license.Substring(30))
        Dim beforeDue As New DateTime(2019, 6, 1)
        Try
            Assert.False(New LorleRex().CheckLicense("ACME", New List(Of Object) From {"Rossi"}, Now, licenseFile))
            ' From here each call differs from the licence in one field only: the date, then the
            ' database, then the company.
            Assert.False(New LorleRex().CheckLicense("OTHER", New List(Of Object) From {"Rossi"}, beforeDue, licenseFile))
            Assert.False(New LorleRex().CheckLicense("ACME", New List(Of Object) From {"Bianchi"}, beforeDue, licenseFile))
        Finally
            File.Delete(licenseFile)
        End Try
    End Sub

    <Fact>
    Public Sub GetLicenseDecodesTheFields()
        Dim slLicense As SortedList = LorleRex.GetLicense(ExpiredLicense())
        Assert.Equal("ACME", slLicense("DB_NAME"))
        Assert.Equal("Rossi", slLicense("COMPANY_NAME"))
        Assert.Equal("20200101", slLicense("DUE_DATE"))
    End Sub

    <Fact>
    Public Sub GetLicenseRefusesTypeNotAllowed()
        ' Strings decode, but a List(Of String) value must be refused.
        Dim license As String = Encode(New SortedList From {{"DB_NAME", New List(Of String) From {"ACME"}}})
        Assert.Throws(Of SerializationException)(Sub() LorleRex.GetLicense(license))
    End Sub

    <Fact>
    Public Sub CryptEncryptsEveryUtf8Byte()
        ' "è" is two bytes in UTF-8; the expected output is eight %-escaped hex bytes.
        Assert.Equal("%7B%B4%11%30%BA%68%C7%61", LorleRex.Crypt(Key, Key, "è"))
    End Sub

End Class
