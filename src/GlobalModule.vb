Imports System.Data.SqlClient
Imports System.IO
Imports System.Security.Cryptography

' Values and database helpers shared by the pages. The login pages set FILE_NAME and Current_Date, then call Main().
Module GlobalModule
    Public Current_Date As String
    Public Units As String
    Public FILE_NAME As String
    ' The key of the values that the pages hand on encrypted in their query strings.
    Public ReadOnly QueryKey As String = ConfigurationManager.AppSettings("QueryKey")
    ''' <summary>
    ''' Empty until Main reads it from the file named by FILE_NAME; every helper below uses it.
    ''' </summary>
    Dim ConnectionString As String

    Sub Main()
        ConnectionString = File.ReadAllText(FILE_NAME).Trim
    End Sub

    ''' <summary>
    ''' The caller must close the returned reader; CloseConnection makes that also close the
    ''' connection.
    ''' </summary>
    Public Function RunQry(ByVal sql As String) As SqlDataReader
        Dim con As New SqlConnection(ConnectionString)
        con.Open()
        Return New SqlCommand(sql, con).ExecuteReader(CommandBehavior.CloseConnection)
    End Function

    ''' <summary>
    ''' Returns "" for no row or a NULL value, so callers test the result for an empty string.
    ''' </summary>
    Public Function RunScalare(ByVal sql As String) As String
        Using con As New SqlConnection(ConnectionString)
            con.Open()
            Dim value As Object = New SqlCommand(sql, con).ExecuteScalar()
            If value Is Nothing OrElse IsDBNull(value) Then Return ""
            Return value.ToString
        End Using
    End Function

    ''' <summary>
    ''' Reads no results, so one call can run a batch of several statements.
    ''' </summary>
    Public Sub RunSP(ByVal sql As String)
        Using con As New SqlConnection(ConnectionString)
            con.Open()
            Dim command As New SqlCommand(sql, con)
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Only assigns the connection string; opening is left to the caller or a data adapter.
    ''' </summary>
    Public Sub BuildConnectionFor(ByVal connection As SqlConnection)
        connection.ConnectionString = ConnectionString
    End Sub

    ''' <summary>
    ''' Derives the key and IV from the given key with PBKDF2 and a fixed salt, so the same key
    ''' always gives the same cipher and Decrypt reverses Encrypt.
    ''' </summary>
    Private Function CipherFor(ByVal key As String) As SymmetricAlgorithm
        Dim cipher As Aes = Aes.Create()
        Dim bytes As New Rfc2898DeriveBytes(key, Encoding.ASCII.GetBytes("PortalForCustomerDemand"))
        cipher.Key = bytes.GetBytes(32)
        cipher.IV = bytes.GetBytes(16)
        Return cipher
    End Function

    ''' <summary>
    ''' UTF-16 bytes in, Base64 out; the output may hold '+', which query strings turn into a space.
    ''' </summary>
    Public Function Encrypt(ByVal clearText As String, ByVal key As String) As String
        Dim clearBytes As Byte() = Encoding.Unicode.GetBytes(clearText)
        Using cipher As SymmetricAlgorithm = CipherFor(key)
            Return Convert.ToBase64String(cipher.CreateEncryptor().TransformFinalBlock(clearBytes, 0, clearBytes.Length))
        End Using
    End Function

    Public Function Decrypt(ByVal cipherText As String, ByVal key As String) As String
        Dim cipherBytes As Byte() = Convert.FromBase64String(cipherText.Replace(" ", "+"))
        Using cipher As SymmetricAlgorithm = CipherFor(key)
            Return Encoding.Unicode.GetString(cipher.CreateDecryptor().TransformFinalBlock(cipherBytes, 0, cipherBytes.Length))
        End Using
    End Function
End Module
