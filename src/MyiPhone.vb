' Extends the Manzana device class with helpers that return text, which Program's command loop
' prints to standard output. Listings come back as tab-joined strings, checks come back as "TRUE"
' or "FALSE", and most failures are caught and turned into an empty or FALSE result. Copies in
' both directions stream through a 65537-byte buffer. Copying from the phone reports progress and
' can be stopped through a lock file in the temp folder.
Imports System.IO

Public Class MyiPhone
    Inherits Manzana.iPhone

    Public Event iPhoneConnected()
    Public Event iPhoneDisconnected()

    Private Sub iPhoneConnected_EventHandler(ByVal sender As System.Object, ByVal args As Manzana.ConnectEventArgs)
        RaiseEvent iPhoneConnected()
    End Sub
    Private Sub iPhoneDisconnected_EventHandler(ByVal sender As System.Object, ByVal args As Manzana.ConnectEventArgs)
        RaiseEvent iPhoneDisconnected()
    End Sub

    ''' <summary>
    ''' Joins the phone folder's subdirectory names with a tab after each one, so "a" and "b" give
    ''' "a&lt;tab&gt;b&lt;tab&gt;". Any exception yields an empty string, and Main does not print an
    ''' empty result.
    ''' </summary>
    Function getPath(ByVal sPath As String) As String
        Dim outString As String = ""
        Dim rDir As String
        ' The root is passed to the library as an empty string rather than "/".
        If sPath = "/" Then
            sPath = ""
        End If
        Try
            For Each rDir In Me.GetDirectories(sPath)
                outString = outString & rDir & vbTab
            Next
        Catch
            Return ""
        End Try
        Return outString
    End Function
    Function getPathFiles(ByVal sPath As String) As String
        Dim outString As String = ""
        Dim rDir As String
        If sPath = "/" Then
            sPath = ""
        End If
        Try
            For Each rDir In Me.GetFiles(sPath)
                outString = outString & rDir & vbTab
            Next
        Catch
            Return ""
        End Try
        Return outString
    End Function
    Function fiExists(ByVal sourceOnPhone As String) As String
        Try
            If Me.Exists(sourceOnPhone) = True Then
                Return "TRUE"
            Else
                Return "FALSE"
            End If
        Catch
            Return "FALSE"
        End Try
    End Function
    Function rmFile(ByVal dPhone As String) As String
        Try
            Me.DeleteFile(dPhone)
        Catch
            Return "False"
        End Try
        ' Success is judged by checking again, after the delete, whether the path still exists.
        If Me.Exists(dPhone) = True Then
            Return "FALSE"
        Else
            Return "TRUE"
        End If
    End Function
    ''' <summary>
    ''' Returns "FALSE" without creating anything when the path exists; an exception from
    ''' CreateDirectory is not caught here and reaches Main's loop handler.
    ''' </summary>
    Function mkDir(ByVal destinationOnPhone As String) As String
        If Me.Exists(destinationOnPhone) = False Then
            Me.CreateDirectory(destinationOnPhone)
            Return "TRUE"
        Else
            Return "FALSE"
        End If
    End Function
    Function fileSizeInChunks(ByVal sourceOnPhone As String) As Integer
        ' Buf(65536) has an upper bound of 65536, so chunks are 65537 bytes. A 200000-byte file
        ' gives 200000 \ 65537 = 3, the remainder is dropped, and a missing file gives 0.
        Dim Buf(65536) As Byte
        Dim ChunkLen As Integer = Buf.Length

        If Me.Exists(sourceOnPhone) = True Then
            Return System.Convert.ToInt32(Me.FileSize(sourceOnPhone) \ System.Convert.ToUInt64(ChunkLen))
        Else
            Return 0
        End If

    End Function
    ''' <summary>
    ''' Returns "copystatus", the chunk count as N/N and TRUE or FALSE, separated by tabs. During
    ''' the copy it prints "curchunk&lt;tab&gt;index/total". Another process can cancel the copy by
    ''' deleting the lock file, and the partial local file is then removed.
    ''' </summary>
    Function copyFromPhone(ByVal sourceOnPhone As String, ByVal destinationOnComputer As String) As String
        Dim Buf(65536) As Byte
        Dim ChunkLen As Integer = Buf.Length
        Dim success As Boolean = False
        Dim copycancelled As Boolean
        Dim label As String

        If Me.Exists(sourceOnPhone) = False Then
            Return "copystatus " & vbTab & "0/0" & vbTab & "FALSE"
        End If

        ' An existing local target is deleted first; if that delete fails, the call returns a 0/0
        ' FALSE status before opening anything.
        If File.Exists(destinationOnComputer) = True Then
            Try
                Kill(destinationOnComputer)
            Catch
                Return "copystatus " & vbTab & "0/0" & vbTab & "FALSE"
            End Try
        End If

        Dim nowTick, chunkIndex, lastCheckTick As Integer
        label = "0"

        If Me.Exists(sourceOnPhone) Then
            Dim semaphorePath As String = Path.GetTempPath & "dpcopypipe.lck"
            File.Create(semaphorePath).Close()
            copycancelled = False

            ' The total uses the same floor division as fileSizeInChunks, so the index of a final
            ' partial chunk can reach the total.
            label = Format(Me.FileSize(sourceOnPhone) \ System.Convert.ToUInt64(ChunkLen), "0")
            Dim localFile As FileStream = Nothing
            Dim phoneFile As Manzana.iPhoneFile = Nothing
            Try
                phoneFile = Manzana.iPhoneFile.OpenRead(Me, sourceOnPhone)
                localFile = File.OpenWrite(destinationOnComputer)

                Dim ChunkActual As Integer = phoneFile.Read(Buf, 0, ChunkLen)
                lastCheckTick = System.Environment.TickCount
                chunkIndex = 0
                While ChunkActual > 0
                    localFile.Write(Buf, 0, ChunkActual)
                    ChunkActual = phoneFile.Read(Buf, 0, ChunkLen)
                    nowTick = System.Environment.TickCount
                    ' The lock file and the progress line are checked only after more than 500 ms
                    ' of TickCount have passed, not on every chunk.
                    If (nowTick - lastCheckTick) > 500 Then
                        If File.Exists(semaphorePath) = False Then
                            copycancelled = True
                            Exit While
                        Else

                            lastCheckTick = nowTick
                            Console.WriteLine("curchunk" & vbTab & Format(chunkIndex, "0") & "/" & label)
                        End If
                    End If
                    chunkIndex += 1
                End While
                phoneFile.Close()
                localFile.Close()
                If copycancelled = True Then
                    File.Delete(destinationOnComputer)
                End If
                success = True
            Catch ex As Exception
                success = False
            Finally
                If phoneFile IsNot Nothing Then phoneFile.Close()
                If localFile IsNot Nothing Then localFile.Close()
            End Try
        Else
            success = False
        End If
        If success = True Then

            Return "copystatus " & vbTab & label & "/" & label & vbTab & "TRUE"

        Else
            Return "copystatus " & vbTab & label & "/" & label & vbTab & "FALSE"
        End If
    End Function
    ''' <summary>
    ''' A trailing "/" on the destination appends the local file name, with its %XX escapes
    ''' restored. A local folder is created on the phone if absent and then copied recursively; cDir
    ''' ends in "/" so each child's name is appended. A folder copy always reports TRUE, and a
    ''' missing source reports FALSE.
    ''' </summary>
    Function copyToPhoneAt(ByVal sourceOnComputer As String, ByVal destinationOnPhone As String) As String
        Dim wasSuccessful As Boolean = False
        Dim fileName As String = Path.GetFileName(sourceOnComputer)
        If destinationOnPhone.EndsWith("/") Then
            destinationOnPhone = destinationOnPhone & UnfixPhoneFilename(fileName)
        End If
        If File.Exists(sourceOnComputer) Then
            wasSuccessful = copy1ToPhoneAt(sourceOnComputer, destinationOnPhone)
        ElseIf Directory.Exists(sourceOnComputer) Then
            If Me.Exists(destinationOnPhone) = False Then
                Me.CreateDirectory(destinationOnPhone)
            End If
            Dim cDir = destinationOnPhone & "/"
            Dim currentFile, currentFolder As String
            For Each currentFile In Directory.GetFiles(sourceOnComputer)
                copyToPhoneAt(currentFile, cDir)
            Next

            For Each currentFolder In Directory.GetDirectories(sourceOnComputer)
                copyToPhoneAt(currentFolder, cDir)
            Next
            wasSuccessful = True
        Else
            'no file
        End If
        If wasSuccessful = True Then
            Return "TRUE"
        Else
            Return "FALSE"
        End If
    End Function
    ''' <summary>
    ''' Skips Thumbs.db and .DS_Store by reporting success without copying them. An existing phone
    ''' file is deleted first, and a failed delete returns False. The file is then written in
    ''' 65537-byte reads until Read returns 0.
    ''' </summary>
    Private Function copy1ToPhoneAt(ByVal sPC As String, ByVal dPhone As String) As Boolean
        Dim Buf(65536) As Byte
        If Path.GetFileName(sPC) = "Thumbs.db" Then
            Return True
        End If
        If Path.GetFileName(sPC) = ".DS_Store" Then
            Return True
        End If

        If Me.Exists(dPhone) = True Then
            Try
                Me.DeleteFile(dPhone)
            Catch
                Return False
            End Try
        End If

        Dim phoneStream As Manzana.iPhoneFile = Nothing
        Dim pcStream As FileStream = Nothing
        Try
            phoneStream = Manzana.iPhoneFile.OpenWrite(Me, dPhone)
            pcStream = File.OpenRead(sPC)
            Dim count As Integer
            count = pcStream.Read(Buf, 0, Buf.Length)
            While (count > 0)
                phoneStream.Write(Buf, 0, count)
                count = pcStream.Read(Buf, 0, Buf.Length)
            End While
            phoneStream.Close()
            pcStream.Close()
        Catch ex As Exception
            Return False
        Finally
            If phoneStream IsNot Nothing Then phoneStream.Close()
            If pcStream IsNot Nothing Then pcStream.Close()
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Turns %XX escapes back into the listed characters, using each character's uppercase hex
    ''' code; ":" is code 58, hex 3A, so "a%3Ab" becomes "a:b". Because "%" is handled last, "%253A"
    ''' survives the ":" pass and only then becomes "%3A".
    ''' </summary>
    Private Function UnfixPhoneFilename(ByVal aName As String) As String
        Dim tName As String = aName
        Dim aChar As Char
        Dim badChars As String = ":/\*?<>|" & Chr(34) & "%"
        For Each aChar In badChars
            tName = Replace(tName, "%" & Hex(Asc(aChar)), aChar)
        Next aChar
        Return tName
    End Function
End Class
