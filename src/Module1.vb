' Connect reads the server and database names from ServerName.txt beside the executable, then
' calls CheckServerDetail to load a SQL login from ServerDetail.txt, and opens the shared db
' connection with it. An empty login selects Windows integrated security; otherwise the decrypted
' user ID and password go into the connection string. Encrypt and Decrypt are a matched pair: AES
' with a key and IV derived from a fixed passphrase and salt, UTF-16 text and Base64 output. The
' ServerDetails form writes ServerDetail.txt with Encrypt, and CheckServerDetail reads it back
' with Decrypt.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography

Module Module1
    ''' <summary>
    ''' Connect opens this connection and leaves it open; MultipleActiveResultSets lets several
    ''' readers stay open on it at once.
    ''' </summary>
    Public db As New SqlConnection
    Public gClsDA As New ClsDA

    Public gServerName, gDBaseName, gUser As String
    ''' <summary>
    ''' If ServerDetail.txt is missing these stay Nothing, which VB treats as equal to "", so
    ''' Connect falls back to integrated security.
    ''' </summary>
    Public gServerUserID As String
    Public gServerUserPWD As String

    Public Function Connect() As Boolean
        ' Every error ends the application after a message, so Connect only ever returns True.
        On Error GoTo ErrHandler
        Dim ServerName, DBaseName As String

        Dim sr As StreamReader = My.Computer.FileSystem.OpenTextFileReader(My.Application.Info.DirectoryPath & "\ServerName.txt")
        ServerName = sr.ReadLine
        ' ReadLine returns Nothing on an empty file, which also compares equal to "" here.
        If ServerName = "" Then
            MsgBox("Server Name not specified", MsgBoxStyle.Critical)
            End
        End If
        DBaseName = sr.ReadLine
        gDBaseName = DBaseName
        ' This has to run before the check below, because that check reads the user ID it fills
        ' in.
        CheckServerDetail()

        If gDBaseName = "" Then
            MsgBox("Database Name not specified", MsgBoxStyle.OkCancel + MsgBoxStyle.Critical)
            End
        End If

        If gServerUserID = "" Then
            db.ConnectionString = "data source = " + ServerName + ";Integrated Security=True;Initial catalog=" + DBaseName + ";MultipleActiveResultSets=True"
        Else
            db.ConnectionString = "Data Source= " + ServerName + ";Initial Catalog= " + DBaseName + ";Persist Security Info=True;User ID=" + gServerUserID + ";password = " + gServerUserPWD + ";MultipleActiveResultSets=True"
        End If
        sr.Close()
        db.Open()
        gServerName = ServerName
        Return True
ErrHandler:
        ' Error 5 shows only its description, and any other error also shows its number.
        Select Case Err.Number
            Case 5
                MsgBox(Err.Description, MsgBoxStyle.Critical)
                End
            Case Else
                MsgBox(Err.Number & vbCrLf & Err.Description, MsgBoxStyle.Critical)
                End
        End Select

    End Function

    Public Sub CheckServerDetail()
        On Error GoTo ErrHandler
        Dim reader As StreamReader = My.Computer.FileSystem.OpenTextFileReader(Application.StartupPath + "\ServerDetail.txt")
        Dim str As String
        ' The first line holds the user ID; the second line, holding the password, is optional.
        str = reader.ReadLine.ToString()
        gServerUserID = Decrypt(str)
        If reader.EndOfStream = False Then
            str = reader.ReadLine().ToString()
            gServerUserPWD = Decrypt(str)
        End If
        reader.Close()
        Exit Sub
ErrHandler:
        Select Case Err.Number
            ' Error 53 (file not found) returns quietly and leaves the login empty.
            Case 53
                Exit Sub
            Case Else
                If reader IsNot Nothing Then reader.Close()
                MsgBox(Err.Number & " " & Err.Description)
        End Select
    End Sub

    Public Function Encrypt(ByVal encryptString As String) As String
        Dim EncryptionKey As String = "<ENCRYPTION_KEY_PLACEHOLDER>"
        ' The text is encoded as UTF-16, so Decrypt must decode it with Encoding.Unicode.
        Dim clearBytes As Byte() = New UnicodeEncoding().GetBytes(encryptString)
        Using encryptor As Aes = Aes.Create()
            ' The same passphrase and salt give the same bytes each time; the first 32 become the
            ' key and the next 16 the IV, and Decrypt must take them in that same order.
            Dim pdb As Rfc2898DeriveBytes = New Rfc2898DeriveBytes(EncryptionKey, Encoding.UTF8.GetBytes("<SALT_PLACEHOLDER>"))
            encryptor.Key = pdb.GetBytes(32)
            encryptor.IV = pdb.GetBytes(16)
            Using ms As MemoryStream = New MemoryStream()
                Using cs As CryptoStream = New CryptoStream(ms, encryptor.CreateEncryptor(), CryptoStreamMode.Write)
                    cs.Write(clearBytes, 0, clearBytes.Length)
                    ' Closing the stream writes the final padded block, so it must happen before
                    ' ms.ToArray.
                    cs.Close()
                End Using
                encryptString = Convert.ToBase64String(ms.ToArray())
            End Using
        End Using
        Return encryptString
    End Function

    Public Function Decrypt(ByVal cipherText As String) As String
        Dim EncryptionKey As String = "<ENCRYPTION_KEY_PLACEHOLDER>"
        ' Base64 text never contains spaces, so any space here is read as '+'.
        cipherText = cipherText.Replace(" ", "+")
        Dim cipherBytes As Byte() = Convert.FromBase64String(cipherText)
        Using encryptor As Aes = Aes.Create()
            Dim pdb As Rfc2898DeriveBytes = New Rfc2898DeriveBytes(EncryptionKey, Encoding.UTF8.GetBytes("<SALT_PLACEHOLDER>"))
            encryptor.Key = pdb.GetBytes(32)
            encryptor.IV = pdb.GetBytes(16)
            Using ms As MemoryStream = New MemoryStream()
                Using cs As CryptoStream = New CryptoStream(ms, encryptor.CreateDecryptor(), CryptoStreamMode.Write)
                    cs.Write(cipherBytes, 0, cipherBytes.Length)
                    cs.Close()
                End Using
                cipherText = Encoding.Unicode.GetString(ms.ToArray())
            End Using
        End Using
        Return cipherText
    End Function

End Module
