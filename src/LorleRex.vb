Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography
Imports System.Text
Imports System.IO
Imports System.Data.SqlClient

Public Class LorleRex

    ''' <summary>
    ''' Keys looked up in the deserialized SortedList; the non-generic SortedList indexer returns
    ''' Nothing for an absent key, which CheckLicense treats the same as an empty value.
    ''' </summary>
    Private Const LICENSE_DB_NAME As String = "DB_NAME"
    Private Const LICENSE_COMPANY_NAME As String = "COMPANY_NAME"
    Private Const LICENSE_DUE_DATE As String = "DUE_DATE"

    ''' <summary>
    ''' Returns True only when the license file at psPath decodes to a non-empty list, is not past
    ''' its due date, and then either matches the trial case or matches psDBName and one of the
    ''' company names; every other outcome returns False.
    ''' </summary>
    Public Function CheckLicense(ByVal psDBName As String, ByVal psCompanyNamesObject As List(Of Object), ByVal pdtActualDate As DateTime, psPath As String) As Boolean

        ' Each object is turned into text with ToString, so only exact string equality with the
        ' license company name counts later.
        Dim slCompanysName As List(Of String) = New List(Of String)
        For Each object_Conto As Object In psCompanyNamesObject
            slCompanysName.Add(object_Conto.ToString)
        Next


        Dim element As String
        Dim license As String
        Dim slLicense As SortedList
        Dim license_SGBD_DB As String = ""
        Dim license_Company_Name As String

        Dim license_DueDateString As String

        Dim format As String = "yyyyMMdd"


        license = ""
        If Not File.Exists(psPath) Then
            CheckLicense = False
            Exit Function
        End If

        Try
            ' Lines are joined with no separator, so a license split over several lines reads the
            ' same as one long line.
            Dim objReader As New System.IO.StreamReader(psPath)
            Do While objReader.Peek() > -1
                license = license & objReader.ReadLine
            Loop
            objReader.Close()
        Catch e As Exception
            CheckLicense = False
            Exit Function
        End Try

        ' Exceptions raised while decrypting or deserializing are not caught here and pass to the
        ' caller.
        slLicense = GetLicense(license)
        If slLicense.Count = 0 Then
            CheckLicense = False
            Exit Function
        End If

        'IF TRIAL
        If slLicense(LICENSE_DB_NAME) IsNot Nothing Then
            license_SGBD_DB = slLicense(LICENSE_DB_NAME)
        Else
            license_SGBD_DB = ""
        End If

        If slLicense(LorleRex.LICENSE_COMPANY_NAME) IsNot Nothing Then
            license_Company_Name = slLicense(LorleRex.LICENSE_COMPANY_NAME)
        Else
            license_Company_Name = ""
        End If

        ' A missing or empty due date becomes "20000101", which the checks below read as "no
        ' expiry".
        If slLicense(LICENSE_DUE_DATE) IsNot Nothing Then
            If slLicense(LICENSE_DUE_DATE).ToString = "" Then
                license_DueDateString = "20000101"
            Else
                license_DueDateString = slLicense(LICENSE_DUE_DATE)
            End If
        Else
            license_DueDateString = "20000101"
        End If

        If Not license_DueDateString.Equals("20000101") Then
            ' Both sides are fixed-width yyyyMMdd strings, so text order matches date order: on
            ' 20240315 with due date 20240301, "20240315" > "20240301" and the check fails, while
            ' the due date itself still passes.
            If pdtActualDate.ToString(format) > license_DueDateString Then
                CheckLicense = False
                Exit Function
            End If
        End If


        ' The trial name with a real, unexpired due date returns True before the database and
        ' company checks.
        If license_SGBD_DB = "DalreTroTrial0" AndAlso Not license_DueDateString.Equals("20000101") Then
            Return True
        End If

        ' Equals is case-sensitive, so the database name must match exactly.
        If Not license_SGBD_DB.Equals(psDBName) Then
            CheckLicense = False
            Exit Function
        End If


        ' An empty company list falls through to False.
        For Each element In slCompanysName
            If element = license_Company_Name Then
                CheckLicense = True
                Exit Function
            End If
        Next


        CheckLicense = False

    End Function

    ''' <summary>
    ''' Reverses Crypt: the input is a run of three-character "%XX" groups, one per encrypted byte.
    ''' </summary>
    Private Shared Function Decrypt(ByVal Chiave() As Byte, ByVal Vettore() As Byte, ByVal sCodeLic As String) As String

        Dim des As New DESCryptoServiceProvider() 'Instantiate a new DES Crypto Service provider
        Dim utf8 As New UTF8Encoding() 'Instantiate a new UTF8 Encoding object to store our string into a Byte array
        Dim inputByteArray() As Byte 'Define the byte array to hold the string
        Dim s As Short
        ' Nine characters give an upper bound of 9/3 - 1 = 2, so three bytes.
        Dim arValoriHexCriptati(((Len(sCodeLic) / 3) - 1)) As Byte

        For s = 0 To sCodeLic.Length - 2 Step 3
            ' HexUnescape turns "%4A" into the character with code 74, and AscW then yields the
            ' byte 74.
            arValoriHexCriptati(s / 3) = CByte(AscW(Uri.HexUnescape(Mid(sCodeLic, s + 1, 3), 0)))
        Next


        des.Key = Chiave
        des.IV = Vettore
        ' TransformFinalBlock also strips the block padding before the bytes are read as UTF-8.
        inputByteArray = des.CreateDecryptor.TransformFinalBlock(arValoriHexCriptati, 0, arValoriHexCriptati.Length)
        Return utf8.GetString(inputByteArray)

    End Function

    ''' <summary>
    ''' Returns the first column of the first row, attaching the transaction only when one is
    ''' passed.
    ''' </summary>
    Private Shared Function GetValue(ByVal myConnection As SqlConnection, ByVal vsSQL As String, Optional ByVal Transaction As SqlTransaction = Nothing) As Object
        Dim mCommand As SqlCommand = New SqlCommand(vsSQL, myConnection) 'Apro il Command

        If Not Transaction Is Nothing Then
            mCommand.Transaction = Transaction
        End If
        GetValue = mCommand.ExecuteScalar
        mCommand = Nothing

    End Function

    ''' <summary>
    ''' Encrypts the UTF-8 bytes of sParametro and writes each output byte as "%XX", so the result
    ''' is three characters per byte and Decrypt can read it back.
    ''' </summary>
    Public Shared Function Crypt(ByVal Chiave() As Byte, ByVal Vettore() As Byte, ByVal sParametro As String) As String

        Dim des As New DESCryptoServiceProvider() 'Instantiate a new DES Crypto Service provider
        Dim utf8 As New UTF8Encoding() 'Instantiate a new UTF8 Encoding object to store our string into a Byte array
        Dim inputByteArray() As Byte 'Define the byte array to hold the string
        Dim s As Short
        Dim SEncry As String = ""

        des.Key = Chiave
        des.IV = Vettore
        inputByteArray = des.CreateEncryptor.TransformFinalBlock(utf8.GetBytes(sParametro), 0, utf8.GetByteCount(sParametro))

        For s = 0 To UBound(inputByteArray)
            SEncry = SEncry & Uri.HexEscape(ChrW(inputByteArray(s)))
        Next

        Return SEncry
    End Function

    ''' <summary>
    ''' The decrypted text is itself hex; each pair becomes one byte of a BinaryFormatter stream
    ''' holding the SortedList.
    ''' </summary>
    Public Shared Function GetLicense(Optional ByVal sLicenza As String = "") As SortedList

        Dim chiave() As Byte = {1, 2, 3, 4, 5, 6, 7, 8}
        Dim vet() As Byte = {1, 2, 3, 4, 5, 6, 7, 8}

        Dim i As Integer
        Dim SLListe As SortedList
        Dim BIFormat As BinaryFormatter
        Dim FBinRead As MemoryStream
        Dim sdeco As String
        SLListe = New SortedList()
        BIFormat = New BinaryFormatter()
        BIFormat.Binder = New LicenseBinder()

        sdeco = sLicenza
        ' Only Nothing skips decoding and yields an empty list; the default "" still goes through
        ' Decrypt.
        If sdeco Is Nothing Then
        Else

            sdeco = Decrypt(chiave, vet, sdeco)


            Dim fileCryptedData() As Byte
            ' A decoded string of 2n characters gives n bytes; "0A1F" becomes two bytes.
            ReDim fileCryptedData(sdeco.Length / 2 - 1)

            For i = 0 To fileCryptedData.GetUpperBound(0) Step 1
                ' "&h0A" parsed by Val gives 10.
                fileCryptedData(i) = CByte(Val("&h" & sdeco.Substring(i * 2, 2)))
            Next


            FBinRead = New MemoryStream(fileCryptedData)
            SLListe = CType(BIFormat.Deserialize(FBinRead), SortedList)
            Return SLListe
        End If

        Return SLListe

    End Function

    ''' <summary>
    ''' Limits what the license stream may name.
    ''' </summary>
    Private NotInheritable Class LicenseBinder
        Inherits SerializationBinder

        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            ' A type resolves only when its assembly name starts with "mscorlib," and the loaded
            ' type lives in the same assembly as Object.
            If assemblyName IsNot Nothing AndAlso assemblyName.StartsWith("mscorlib,", StringComparison.Ordinal) Then
                Dim t As Type = Type.GetType(typeName & ", " & assemblyName)
                ' Only String and the System.Collections and System.Globalization namespaces pass;
                ' other types, such as Int32 in System, reach the throw below.
                If t IsNot Nothing AndAlso t.Assembly Is GetType(Object).Assembly AndAlso
                   (t Is GetType(String) OrElse t.Namespace = "System.Collections" OrElse t.Namespace = "System.Globalization") Then
                    Return t
                End If
            End If
            Throw New SerializationException("Tipo non consentito nella licenza: " & typeName)
        End Function
    End Class

End Class
