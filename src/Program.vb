' Runs a line-based command server over standard input and output for another process. After a
' first line is read and the device wrapper is created, it prints a random challenge and continues
' only if the next line equals the challenge's HMAC-SHA1 hex digest. Each later line holds a
' command code and up to two tab-separated arguments, which are passed to MyiPhone. A line of "q",
' "quit" or end of input stops the loop.
Imports System.IO
Imports System.Text

Module Program
    Dim iPhoneInterface As MyiPhone
    Dim writeDebug As Boolean
    Dim debugFilePath As String
    Sub Main()
        Dim lastFieldIndex As Integer
        Dim p0, p1, command, iphoneRes, commandLine As String
        Dim pCounter As Integer = 0
        ' createDebugFile returns False, so writeDebug stays off and writeDebugData writes
        ' nothing.
        writeDebug = createDebugFile()
        writeDebugData("Started")
        command = Console.ReadLine()
        writeDebugData("Ready")
        ' The encoding is set after the first line has been read, so only later lines are decoded
        ' as UTF-8.
        Console.InputEncoding = System.Text.Encoding.UTF8
        Dim dataArray() As String
        Dim iphoneOK As Boolean = False
        Try
            iPhoneInterface = New MyiPhone()
            iphoneOK = True
            writeDebugData("iPhone instantiated")

        Catch ex As Exception
            writeDebugData("iPhone instantiated failed")
            Console.WriteLine("constructor failed: " & ex.Message)
        End Try
        If iphoneOK = False Then
            Exit Sub
        End If
        Dim plainText As String = generateCheckValue()
        Dim checkvalue As String = encrypt(plainText, "SHARED_CHECK_KEY_PLACEHOLDER")
        Console.WriteLine(plainText)
        ' The reply must match the digest exactly, including encrypt's unpadded hex; any other
        ' line ends the program without output.
        If Console.ReadLine() <> checkvalue Then
            writeDebugData("cc false")
            Exit Sub
        Else
            Console.WriteLine("OK")
            writeDebugData("cc true")
        End If

        command = ""
        p0 = ""
        p1 = ""
        commandLine = ""
        ' Each pass handles the previous command before reading the next line, so the first pass
        ' runs the empty command and only reads input.
        Do While (command <> "quit")
            Try
                pCounter += 1
                iphoneRes = ""
                Select Case command
                    Case "ic"
                        iphoneRes = boolToString(iPhoneInterface.IsConnected)
                    Case "gp"
                        iphoneRes = iPhoneInterface.getPath(p0)
                    Case "gf"
                        iphoneRes = iPhoneInterface.getPathFiles(p0)
                    Case "fe"
                        iphoneRes = iPhoneInterface.fiExists(p0)
                    Case "rm"
                        iphoneRes = iPhoneInterface.rmFile(p0)
                    Case "mk"
                        iphoneRes = iPhoneInterface.mkDir(p0)
                    Case "dn"
                        iphoneRes = iPhoneInterface.DeviceName
                    Case "di"
                        iphoneRes = iPhoneInterface.DeviceType & " " & iPhoneInterface.DeviceVersion
                        If iPhoneInterface.IsJailbreak = True Then
                            iphoneRes = iphoneRes & " Jailbroken"
                        End If
                    Case "id"
                        iphoneRes = iPhoneInterface.DeviceId
                    Case "cp"
                        iphoneRes = iPhoneInterface.copyFromPhone(p0, p1)
                    Case "ct"
                        iphoneRes = iPhoneInterface.copyToPhoneAt(p0, p1)
                    Case ""
                        'Nothing
                    Case Else
                        iphoneRes = "cmd KO"
                End Select
                ' Results of two characters or fewer are not written, and this includes the empty
                ' string from failed listings. Each written result is preceded by the command line
                ' that produced it.
                If (iphoneRes <> "") And (iphoneRes.Length > 2) Then
                    Console.WriteLine(commandLine & vbCrLf & iphoneRes)
                End If
                If pCounter < 4 Then
                    writeDebugData("wl res:" & commandLine & vbCr & iphoneRes)
                End If
                command = Console.ReadLine()

                If command Is Nothing OrElse command = "q" Then
                    writeDebugData("quit")
                    Exit Sub
                Else
                    commandLine = command
                End If
                ' p0 and p1 keep their earlier values when a line has fewer fields, so
                ' "gp<tab>/Media" followed by "gf" lists the files of /Media.
                dataArray = command.Split(vbTab)
                lastFieldIndex = UBound(dataArray)
                command = dataArray(0)
                If lastFieldIndex > 0 Then
                    p0 = dataArray(1)
                End If
                If lastFieldIndex > 1 Then
                    p1 = dataArray(2)
                End If
            Catch
                writeDebugData("while ex")
                ' Drop the failed command, so the next pass reads the next line.
                command = ""
            End Try

        Loop
        writeDebugData("out of while")
    End Sub
    ''' <summary>
    ''' Computes an HMAC-SHA1 of plainText's ASCII bytes, keyed with key's ASCII bytes. It returns
    ''' uppercase hex without zero padding, so byte 0x0F adds "F" and the result is 20 to 40
    ''' characters long.
    ''' </summary>
    Public Function encrypt(ByVal plainText As String, _
 ByVal key As String) As String
        ' Convert the plaintext string to a byte array. 
        Dim plaintextBytes() As Byte = _
            System.Text.Encoding.ASCII.GetBytes(plainText)
        Dim hmacsha1 As System.Security.Cryptography.HMACSHA1 = _
            New System.Security.Cryptography.HMACSHA1( _
                System.Text.Encoding.ASCII.GetBytes(key))

        ' Encrypt the plaintext.
        Dim ciphertext() As Byte = _
            hmacsha1.ComputeHash(plaintextBytes)
        hmacsha1.Clear()

        ' Convert the byte array to a string
        Dim ciphertextString As String = ""
        Dim i, maxSymbol As Integer
        maxSymbol = UBound(ciphertext)
        For i = 0 To maxSymbol
            ciphertextString = ciphertextString & Hex(ciphertext(i))
        Next i

        ' Return the encrypted string.
        Return ciphertextString
    End Function

    ''' <summary>
    ''' Each of the 20 random bytes, taken mod 25 and added to 65, gives a letter from A to Y; for
    ''' example, byte 200 gives 200 mod 25 = 0, which is "A".
    ''' </summary>
    Function generateCheckValue() As String
        Dim i As Integer
        Dim checkValue As String = ""
        Dim generator As New System.Security.Cryptography.RNGCryptoServiceProvider()
        Dim rndByte(0) As Byte
        For i = 0 To 19
            generator.GetBytes(rndByte)
            checkValue = checkValue & Chr(65 + (rndByte(0) Mod 25))
        Next
        Return checkValue
    End Function

    Function createDebugFile() As Boolean
        Return False
    End Function
    ''' <summary>
    ''' Appends the text and a line feed to debugFilePath as UTF-8, and swallows any I/O error.
    ''' </summary>
    Sub writeDebugData(ByVal dData As String)
        If writeDebug = True Then
            Dim deBugFile As FileStream
            Try
                deBugFile = File.Open(debugFilePath, FileMode.Append)
                Dim encText As Byte() = New UTF8Encoding(True).GetBytes(dData & vbLf)
                deBugFile.Write(encText, 0, encText.Length)
                deBugFile.Close()
            Catch
            End Try
        End If
    End Sub
End Module
