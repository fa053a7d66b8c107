' Shared helpers for a Windows Forms program: message and error boxes, size and hex formatting,
' SHA-1 hashing, text clean-up, date and integer checks, process launching and a waiting loop that
' keeps the UI responsive. Most helpers catch their own exceptions and then either report them
' through aafBlad or return a neutral value such as an empty string or False. The byte-array and
' string SHA-1 overloads wrap their data in a MemoryStream and pass it to the stream overload,
' which does the hashing.
Imports System.Management
Imports System.Text
Imports System.Security.Cryptography
Imports System.IO

Public Module modTools

    '****************************************
    Friend Function aafMessageBox(strTekst1 As String, _
                                  strTekst2 As String, _
                                  strTekst3 As String, _
                                  Icon As MessageBoxIcon, _
                                  button As MessageBoxButtons) As MsgBoxResult

        ' If building or showing the box fails, the error is reported and this default zero value
        ' is returned, which matches none of the button results.
        Dim mrsResult As MsgBoxResult = Nothing

        Try
            Dim strMessage As String = ""

            strMessage = strMessage & strTekst1.Trim

            ' The blank-line pair is added only when the text built so far and the next part are
            ' both non-empty, so empty parts leave no stray blank lines; for example ("A", "",
            ' "C") gives "A", then a blank line, then "C". A Nothing part throws on Trim and is
            ' reported through aafBlad.
            If strMessage.Trim.Length > 0 AndAlso strTekst2.Trim.Length > 0 Then
                strMessage = strMessage & vbNewLine & vbNewLine
            End If

            strMessage = strMessage & strTekst2.Trim

            If strMessage.Trim.Length > 0 AndAlso strTekst3.Trim.Length > 0 Then
                strMessage = strMessage & vbNewLine & vbNewLine
            End If

            strMessage = strMessage & strTekst3.Trim

            ' MessageBox.Show returns a DialogResult, which is stored here as a MsgBoxResult
            ' through its numeric value; the caption is the application name held by aapAplikacja.
            mrsResult = MessageBox.Show(strMessage, modAplikacja.aapAplikacja.aapNazwa, button, Icon)
        Catch ex As Exception
            Call aafBlad(ex, 0, GetType(modTools).Name, "aafMessageBox")
        End Try

        Return mrsResult
    End Function

    '****************************************
    Friend Sub aafBlad(ex As Exception, intNumer As Integer, strModul As String, strProc As String)
        Dim strError As String

        strError = ""
        ' The text holds the exception message, a blank line, then the module and procedure names
        ' passed by the caller; this routine has no Try, so a failure here reaches its caller.
        strError = strError & ex.Message & vbNewLine & vbNewLine
        strError = strError & "moduł: " & strModul & vbNewLine
        strError = strError & "procedura: " & strProc
        Beep()

        MessageBox.Show(strError, "BŁĄD ...", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub


    '****************************************
    Friend Function aafGetPlikRozmiar(lngPlikRozmiar As Long) As String
        Dim strTemp As String = ""

        Try
            ' Thresholds are powers of 1024, so 1536 falls in the KB range: 1536 / 1024 = 1.5,
            ' giving "1.50 KB" in the current culture's number format. Negative sizes reach Case
            ' Else and return an empty string.
            Select Case lngPlikRozmiar
                Case Is >= 1099511627776
                    strTemp = FormatNumber((lngPlikRozmiar / 1099511627776), 2) & " TB"
                Case 1073741824 To 1099511627775
                    strTemp = FormatNumber((lngPlikRozmiar / 1073741824), 2) & " GB"
                Case 1048576 To 1073741823
                    strTemp = FormatNumber((lngPlikRozmiar / 1048576), 2) & " MB"
                Case 1024 To 1048575
                    strTemp = FormatNumber((lngPlikRozmiar / 1024), 2) & " KB"
                Case 0 To 1023
                    strTemp = FormatNumber((lngPlikRozmiar), 2) & " B"
                Case Else
                    strTemp = ""
            End Select

        Catch ex As Exception
            strTemp = ""
        End Try

        Return strTemp
    End Function

    '****************************************
    Friend Function aafSha1(achDane() As Byte) As String
        Dim strResult As String = ""

        Try
            ' A Nothing array makes the MemoryStream constructor throw, which is reported, and ""
            ' is returned.
            Dim iostream As New MemoryStream(achDane)

            strResult = aafSha1(iostream)

            iostream.Close()
            iostream = Nothing
        Catch ex As Exception
            aafBlad(ex, 0, GetType(modTools).Name, "fSha1(byte())")
        End Try

        Return strResult
    End Function

    '****************************************
    Friend Function aafSha1(strDana As String) As String
        Dim strResult As String = ""

        Try
            ' The string is encoded as UTF-8 first, so the hash equals the hash of those UTF-8
            ' bytes.
            Dim iostream As New MemoryStream(Encoding.UTF8.GetBytes(strDana))

            strResult = aafSha1(iostream)

            iostream.Close()
            iostream = Nothing
        Catch ex As Exception
            aafBlad(ex, 0, GetType(modTools).Name, "fSha1(string)")
        End Try

        Return strResult
    End Function

    '****************************************
    Friend Function aafSha1(srmDane As Stream) As String
        Dim strResult As String = ""

        Try
            ' Rewinding makes the whole stream be hashed whatever its current position; a stream
            ' that cannot seek throws here, which is reported, and "" is returned.
            srmDane.Seek(0, SeekOrigin.Begin)

            Dim sha1 As New SHA1CryptoServiceProvider
            Dim hash As Byte() = sha1.ComputeHash(srmDane)

            Dim sb As New StringBuilder
            For Each h As Byte In hash
                ' A SHA-1 hash is 20 bytes, so the result is 40 uppercase hex characters.
                sb.Append(String.Format("{0:X2}", h))
            Next
            strResult = sb.ToString.ToUpper

            sha1 = Nothing
        Catch ex As Exception
            aafBlad(ex, 0, GetType(modTools).Name, "fSha1(stream)")
        End Try

        Return strResult
    End Function


    '****************************************
    Friend Function aafArrayToHexString(achDane() As Byte) As String
        Dim strResult As String = ""

        Try
            Dim intIndex As Integer = 0
            Dim strTemp As String = ""

            ' For an empty array GetUpperBound(0) is -1, so the loop does not run and "" is
            ' returned; {&H0A, &HFF} gives "0AFF".
            For intIndex = 0 To achDane.GetUpperBound(0)
                strTemp = strTemp & achDane(intIndex).ToString("X2")
            Next

            strResult = strTemp
        Catch ex As Exception
            aafBlad(ex, 0, GetType(modTools).Name, "aafArrayToHexString")
        End Try

        Return strResult
    End Function

    '****************************************
    Friend Function aafRemoveWhiteChars(ByRef strDane As String) As Boolean
        ' Becomes True once any space has been dropped; the cleaned text is written back through
        ' the ByRef argument.
        Dim blnResult As Boolean = False

        Dim intIndex As Integer = 0
        Dim strResult As String = ""

        Dim blnZnak As Boolean = False

        For intIndex = 0 To strDane.Length - 1
            blnZnak = False
            ' Only the space character is examined, so tabs and other whitespace are kept. A space
            ' is dropped at the start of the result, after "-", before another space or "-", or as
            ' the last character, because then the inner If leaves blnZnak False. For example "  a
            ' - b " becomes "a-b" and the function returns True. Nothing input throws, since there
            ' is no Try.
            Select Case strDane.Substring(intIndex, 1)
                Case " " ' SPACJA
                    If strResult.Length = 0 Then
                        blnZnak = False
                    ElseIf strResult.Length > 0 AndAlso _
                                strResult.Substring(strResult.Length - 1, 1) = "-" Then
                        blnZnak = False
                    ElseIf intIndex < strDane.Length - 1 Then
                        Select Case strDane.Substring(intIndex + 1, 1)
                            Case " ", "-"
                                blnZnak = False
                            Case Else
                                blnZnak = True
                        End Select
                    End If

                Case Else
                    blnZnak = True

            End Select

            If blnZnak Then
                strResult = strResult & strDane.Substring(intIndex, 1)

            Else
                blnResult = True

            End If

        Next

        strDane = strResult

        Return blnResult
    End Function

    Friend Function aafIsDate(strData As String) As Boolean
        Dim blnResult As Boolean = False

        Try
            strData = Trim(strData)

            ' Only strings that are exactly 10 characters long after trimming are parsed, using
            ' the current culture's date rules; any parse failure returns False.
            If strData.Length = 10 Then
                Dim dtValue As DateTime = DateTime.Parse(strData)
                blnResult = True
            Else
                blnResult = False
            End If

        Catch ex As Exception
            blnResult = False
        End Try

        Return blnResult
    End Function

    '****************************************
    Friend Function aafIsInteger(strDane As String) As Boolean
        Dim blnResult As Boolean = False

        Try
            strDane = Trim(strDane)
            ' CInt accepts more than plain digits: "12.6" is rounded to 13 and counts as an
            ' integer, while values outside the Integer range throw and return False.
            Dim intVar As Integer = CInt(strDane)
            blnResult = True
        Catch ex As Exception
            blnResult = False
        End Try

        Return blnResult
    End Function

    '****************************************
    Friend Function aafShell(strFileName As String, _
                             strWorkingDirectory As String, _
                             strArguments As String, _
                             blnWaitForExit As Boolean, _
                             WindowStyle As ProcessWindowStyle) As Integer

        ' Stays -1 unless the call waits, because ExitCode can only be read once the process has
        ' exited.
        Dim intResult As Integer = -1

        Dim proc As New Process()

        proc.StartInfo.FileName = strFileName

        If strWorkingDirectory.Length > 0 Then
            proc.StartInfo.WorkingDirectory = strWorkingDirectory
        End If

        proc.StartInfo.Arguments = strArguments
        proc.StartInfo.WindowStyle = WindowStyle
        ' Shell execute lets strFileName be a document opened by its associated program, not only
        ' an executable. A failed Start throws to the caller, because this function has no Try.
        proc.StartInfo.UseShellExecute = True
        proc.StartInfo.RedirectStandardOutput = False
        proc.StartInfo.CreateNoWindow = True

        proc.Start()

        If blnWaitForExit = True Then
            proc.WaitForExit()
            intResult = proc.ExitCode
        End If

        proc.Dispose()
        proc = Nothing

        ' Lets pending window messages run after the launch or the wait.
        Application.DoEvents()

        Return intResult
    End Function

    Public Sub aafWait(lngInterwal As Long)

        ' The loop busy-waits, pumping messages so the UI stays responsive, which also means event
        ' handlers can run before this returns. A zero or negative interval returns at once.
        Dim dtmTo As DateTime = DateTime.Now.AddMilliseconds(lngInterwal)

        While (DateTime.Now < dtmTo)
            Application.DoEvents()
        End While

    End Sub

End Module
