Public Class LorleRexTests

    <Fact>
    Public Sub CheckLicenseRefusesMissingFile()
        Dim missing As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Assert.False(New LorleRex().CheckLicense("ACME", New List(Of Object) From {"Rossi"}, Now, missing))
    End Sub

End Class
