Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports System.IO
Imports System.Data.SQLite
Imports System.Security.Cryptography
Imports System.Security.Permissions
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Management
Imports System.Drawing.Printing

''' <summary>
''' COM visibility lets script in the page loaded into dashboard call this form's public members
''' through window.external, because Load makes the form its ObjectForScripting.
''' </summary>
<ComVisibleAttribute(True)> _
<PermissionSet(SecurityAction.Demand, Name:="FullTrust")> _
Public Class Form1
    Dim SQLiteConnection As New SQLiteConnection
    Dim SQLitecmd As New SQLiteCommand
    Dim SQLitedr As SQLiteDataReader
    ''' <summary>
    ''' Shared command text. Each data method overwrites it before running its own statement.
    ''' </summary>
    Dim SQLstr As String = ""
    ''' <summary>
    ''' Empty until Load builds it. Check_Login, Update_Name and User_Data all open their
    ''' connections from it, so they rely on Load having run first.
    ''' </summary>
    Dim liteconnection As String = ""
    Dim apppath = ""
    ''' <summary>
    ''' Encrypted machine key built in Load. It is stored in the Data column by User_Data and
    ''' matched by Check_Login, so the same drive yields the same login row across runs.
    ''' </summary>
    Dim devicecode
    ''' <summary>
    ''' Sort field held on behalf of the page. Load seeds it, and the page writes and reads it
    ''' through Set_Sort_Field and Get_Sort_Field.
    ''' </summary>
    Dim orderfield = ""
    ''' <summary>
    ''' Minimum window size. Load applies it, and Form1_Resize enforces it.
    ''' </summary>
    Dim maxWidth As Integer = 1024
    Dim maxHeight As Integer = 768
    Dim connection As SqlConnection

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Width = maxWidth
        Me.Height = maxHeight
        ' Centres the form on the screen with integer division. On a 1920x1080 screen, Top = 540 -
        ' 384 = 156 and Left = 960 - 512 = 448.
        Me.Top = My.Computer.Screen.Bounds.Size.Height \ 2 - Me.Height \ 2
        Me.Left = My.Computer.Screen.Bounds.Size.Width \ 2 - Me.Width \ 2
        dashboard.ObjectForScripting = Me
        dashboard.Width = My.Computer.Screen.Bounds.Size.Width
        dashboard.Height = My.Computer.Screen.Bounds.Size.Height
        dashboard.Url = New Uri("https://app.screener.example/Screener_v1.5")
        CheckForIllegalCrossThreadCalls = False
        apppath = System.Windows.Forms.Application.StartupPath
        ' apppath must be set before this line, because GetDriveSerialNumber reads its drive
        ' letter. The serial plus a fixed suffix is encrypted into devicecode.
        devicecode = Encrypt(GetDriveSerialNumber() & "-" & "ABCDEFGHIJKLMNOPQRSTUVWXYZ123456789", "CHANGEME")
        orderfield = "-ABS_Live_SD"
        ' The file and table are created only when pt.db3 is absent. An existing file that lacks
        ' the table is rebuilt later by Check_Login's error path.
        If Not System.IO.File.Exists(apppath & "\pt.db3") Then
            SQLiteConnection.CreateFile(apppath & "\pt.db3")
            liteconnection = "Data Source=" & apppath & "\pt.db3;Version=3"

            Using connection As New SQLiteConnection(liteconnection)
                ' The command is built from SQLstr while it is still empty. The CommandText
                ' assignment below supplies the CREATE TABLE text that actually runs.
                Using command As New SQLiteCommand(SQLstr, connection)
                    SQLstr = "CREATE TABLE Users(User_Id Text NOT NULL,User_Name TEXT NOT NULL,Data TEXT NULL)"
                    connection.Open()
                    command.CommandText = SQLstr
                    command.ExecuteNonQuery()
                    connection.Close()
                End Using
            End Using
        Else
            liteconnection = "Data Source=" & apppath & "\pt.db3;Version=3"
        End If
    End Sub

    ''' <summary>
    ''' Snaps the window back to maxWidth by maxHeight whenever a resize makes it smaller, so the
    ''' form never stays below 1024x768.
    ''' </summary>
    Private Sub Form1_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        If Me.Width < maxWidth Then
            Me.Width = maxWidth
        End If
        If Me.Height < maxHeight Then
            Me.Height = maxHeight
        End If

    End Sub

    ''' <summary>
    ''' DES-encrypts UTF-8 text with the first 8 characters of the key and a fixed IV, then
    ''' Base64-encodes the result. If the key does not give exactly 8 bytes, the exception is caught
    ''' and its message text is returned in place of ciphertext.
    ''' </summary>
    Public Shared Function Encrypt(ByVal stringToEncrypt As String, ByVal SEncryptionKey As String) As String
        Dim key() As Byte = {}
        Dim IV() As Byte = {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}

        Try
            key = System.Text.Encoding.UTF8.GetBytes(Mid(SEncryptionKey, 1, 8))

            Dim des As New DESCryptoServiceProvider
            Dim inputByteArray() As Byte = Encoding.UTF8.GetBytes(stringToEncrypt)
            Dim ms As New MemoryStream
            Dim cs As New CryptoStream(ms, des.CreateEncryptor(key, IV), CryptoStreamMode.Write)
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            cs.FlushFinalBlock()
            ' Base64 never contains "#" or "%", so in practice only "+" and "=" are rewritten. For
            ' example, "ab+c==" becomes "ab$@$c$$@@$$@@". Decryptvb reverses these substitutions.
            Return Replace(Replace(Replace(Replace(Convert.ToBase64String(ms.ToArray()), "#", "@$@"), "+", "$@$"), "%", "*$*"), "=", "$$@@")
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Takes the first character of apppath as the drive letter and asks WMI's Win32_LogicalDisk
    ''' for that volume's serial. This relies on apppath beginning with a drive letter.
    ''' </summary>
    Function GetDriveSerialNumber() As String
        Dim driveLetter As String = Mid(apppath, 1, 1)
        Dim dsk As New ManagementObject(
        "Win32_LogicalDisk.DeviceID=""" & driveLetter & ":""")

        dsk.Get()
        Return dsk("VolumeSerialNumber").ToString
    End Function

    ''' <summary>
    ''' Looks up the row whose Data equals devicecode. If found, it hands "User_Id~#User_Name" to
    ''' the page's storedata script and returns 1. It returns 3 when no row matches or when anything
    ''' fails.
    ''' </summary>
    Public Function Check_Login()
        Dim result = 0
        Try
            SQLstr = "Select User_Id,User_Name from Users where Data=@Data limit 1"
            Using connection As New SQLiteConnection(liteconnection)
                connection.Open()
                Using command As New SQLiteCommand(connection)
                    command.Parameters.Add(New SQLiteParameter("@Data", ""))
                    command.Parameters("@Data").Value = devicecode
                    command.CommandText = SQLstr
                    Dim sqlitereader As SQLiteDataReader = command.ExecuteReader()
                    If (sqlitereader.HasRows) Then
                        Dim args(0) As Object
                        Using sqlitereader
                            ' The loop keeps only the last row read, but "limit 1" means at most
                            ' one row arrives.
                            While sqlitereader.Read()
                                args(0) = sqlitereader("User_Id") & "~#" & sqlitereader("User_Name")
                            End While
                        End Using
                        dashboard.Document.InvokeScript("storedata", args)
                        result = 1
                    Else
                        sqlitereader.Close()
                        result = 3
                    End If
                End Using
                connection.Close()
            End Using
            Return result
        Catch ex As Exception
            Try
                ' This runs only when the SQLite error text mentions a missing table or column,
                ' and only after the phrase's first character. Other failures just return 3.
                If ex.Message.IndexOf("no such table") > 0 Or ex.Message.IndexOf("no such column") > 0 Then
                    ' CreateFile replaces pt.db3 with an empty file before the table is recreated,
                    ' so any existing rows are gone after this path runs.
                    SQLiteConnection.CreateFile(apppath & "\pt.db3")
                    liteconnection = "Data Source=" & apppath & "\pt.db3;Version=3"
                    Using connection As New SQLiteConnection(liteconnection)
                        Using command As New SQLiteCommand(SQLstr, connection)
                            SQLstr = "CREATE TABLE Users(User_Id Text NOT NULL,User_Name TEXT NOT NULL,Data TEXT NULL)"
                            connection.Open()
                            command.CommandText = SQLstr
                            command.ExecuteNonQuery()
                            connection.Close()
                        End Using
                    End Using
                End If
            Catch ex1 As Exception

            End Try
            Return 3
        End Try
    End Function

    Public Function Get_Data()
        Return devicecode
    End Function

    ''' <summary>
    ''' Stores whatever the page passes, without checking it. Get_Sort_Field returns it unchanged,
    ''' and it keeps "-ABS_Live_SD" from Load until first set.
    ''' </summary>
    Public Function Set_Sort_Field(ByVal field As Object)
        orderfield = field
    End Function

    Public Function Get_Sort_Field()
        Return orderfield
    End Function

    Public Sub Update_Name(ByVal userName As Object)
        Try
            ' The statement has no WHERE clause, so every row in Users receives the new name.
            SQLstr = "Update Users set User_Name=@User_Name"
            Using connection As New SQLiteConnection(liteconnection)
                connection.Open()
                Using command As New SQLiteCommand(connection)
                    command.Parameters.Add(New SQLiteParameter("@User_Name", ""))
                    command.Parameters("@User_Name").Value = userName
                    command.CommandText = SQLstr
                    command.ExecuteNonQuery()
                End Using
                connection.Close()
            End Using
        Catch ex As Exception
            ' The rethrow sends SQLite errors back to the calling script rather than swallowing
            ' them.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Adds a row tagged with devicecode so that the next Check_Login finds this user. Repeated
    ''' calls insert duplicate rows, and Check_Login picks one of them via "limit 1".
    ''' </summary>
    Public Sub User_Data(ByVal userId As Object, ByVal userName As Object)
        Try
            SQLstr = "INSERT INTO Users ( User_Id,User_Name,Data) VALUES (@User_Id,@User_Name,@Data)"
            Using connection As New SQLiteConnection(liteconnection)
                connection.Open()
                Using command As New SQLiteCommand(connection)
                    command.Parameters.Add(New SQLiteParameter("@User_Id", ""))
                    command.Parameters.Add(New SQLiteParameter("@User_Name", ""))
                    command.Parameters.Add(New SQLiteParameter("@Data", ""))
                    command.Parameters("@User_Id").Value = userId
                    command.Parameters("@User_Name").Value = userName
                    command.Parameters("@Data").Value = devicecode
                    command.CommandText = SQLstr
                    command.ExecuteNonQuery()
                End Using
                connection.Close()
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Public Shared Function Decryptvb(ByVal stringToDecrypt As String, ByVal sEncryptionKey As String) As String
        ' Undoes Encrypt's substitutions before Base64 decoding. "*$*" and "@$@" map back to
        ' characters that Base64 output never produced.
        stringToDecrypt = Replace(Replace(Replace(Replace(stringToDecrypt, "*$*", "%"), "$@$", "+"), "@$@", "#"), "$$@@", "=")
        ' This sizing is discarded, because FromBase64String replaces the array below.
        Dim inputByteArray(stringToDecrypt.Length) As Byte
        Dim key() As Byte = {}
        Dim IV() As Byte = {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}
        Try
            ' Left takes the same 8-character key prefix that Mid(...,1,8) takes in Encrypt, so
            ' both produce keys that match here.
            key = System.Text.Encoding.UTF8.GetBytes(Strings.Left(sEncryptionKey, 8))
            Dim des As New DESCryptoServiceProvider
            inputByteArray = Convert.FromBase64String(stringToDecrypt)
            Dim ms As New MemoryStream
            Dim cs As New CryptoStream(ms, des.CreateDecryptor(key, IV), CryptoStreamMode.Write)

            cs.Write(inputByteArray, 0, inputByteArray.Length)
            cs.FlushFinalBlock()
            Return System.Text.Encoding.UTF8.GetString(ms.ToArray)
        Catch e As Exception
            ' Any failure, such as bad Base64, a wrong key or bad padding, yields Nothing rather
            ' than an exception.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Performs the same steps as Encrypt, using Left instead of Mid for the key prefix. For equal
    ''' inputs it returns the same string, including the exception message when the key is not 8
    ''' bytes.
    ''' </summary>
    Public Shared Function Encryptvb(ByVal stringToEncrypt As String, ByVal SEncryptionKey As String) As String
        Dim key() As Byte = {}
        Dim IV() As Byte = {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}

        Try
            key = System.Text.Encoding.UTF8.GetBytes(Strings.Left(SEncryptionKey, 8))

            Dim des As New DESCryptoServiceProvider
            Dim inputByteArray() As Byte = Encoding.UTF8.GetBytes(stringToEncrypt)
            Dim ms As New MemoryStream
            Dim cs As New CryptoStream(ms, des.CreateEncryptor(key, IV), CryptoStreamMode.Write)

            cs.Write(inputByteArray, 0, inputByteArray.Length)
            cs.FlushFinalBlock()

            Return Replace(Replace(Replace(Replace(Convert.ToBase64String(ms.ToArray()), "#", "@$@"), "+", "$@$"), "%", "*$*"), "=", "$$@@")
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

End Class
