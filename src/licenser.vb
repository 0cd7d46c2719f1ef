Option Strict Off
Option Explicit On 
Imports System.IO
Imports System.Text
Imports System.Management
Imports System.Web
Imports System.Windows.Forms
Imports System.Net
Imports Microsoft.Win32
Public Module licenser
    ''' <summary>
    ''' A key is read as groups of loopc characters that start loopc + 1 characters apart, so one
    ''' separator character sits between groups; the last character of each group is the check
    ''' character for the loopc - 1 characters before it.
    ''' </summary>
    Public Const loopc As Integer = 4
    ''' <summary>
    ''' Group count for the shorter key format that calcpos falls back to; with loopc = 4 it reads
    ''' characters 0 through 18.
    ''' </summary>
    Public Const loopk As Integer = 4
    ''' <summary>
    ''' Group count for full main keys and camera keys; with loopc = 4 a key needs at least (5 - 1)
    ''' * 5 + 4 = 24 characters, or Substring throws.
    ''' </summary>
    Public Const KeyRowCount As Integer = 5
    ''' <summary>
    ''' Filled by gepos from license.txt and set to "DEMO" by calcpos or calcpos2 when validation
    ''' fails.
    ''' </summary>
    Public key As String = ""
    ''' <summary>
    ''' Holder name from license.txt; its characters seed the checksum counters, and it is emptied
    ''' whenever validation fails.
    ''' </summary>
    Private holder As String = ""
    ''' <summary>
    ''' Camera keys stored by read_cam_licenses from index 0 upward; Sendlicense joins the whole
    ''' array with spaces, and Nothing entries join as empty text.
    ''' </summary>
    Private keys(10) As String
    Public IsLicenseInvalid As Boolean = False
    Public hasflg As Boolean = False
    Public Function get_holder() As String
        Return holder
    End Function
    Public Function get_key() As String
        ' Any non-empty key is returned as-is; an empty key reports "DEMO".
        If key > "" Then
            Return key
        End If
        Return "DEMO"
    End Function

    ''' <summary>
    ''' Folds each holder character into both counters: c1 gains the character code plus its 1-based
    ''' position and c2 gains the code minus the position, then each is pulled down by the minus
    ''' step while above max and up by the plus step while below min. The counters are ByRef and
    ''' build on the caller's values, and an empty holder leaves them unchanged. With calcpos's
    ''' arguments and holder "A" (code 65): c1 = 66, minus 7 nine times gives 3; c2 = 64, minus 11
    ''' six times gives -2, plus 6 gives 4.
    ''' </summary>
    Public Sub UpdateChecksumCounters(ByRef c1 As Integer, ByRef c2 As Integer, _
                    ByVal c1min As Integer, ByVal c1max As Integer, ByVal c1minus As Integer, ByVal c1plus As Integer, _
                    ByVal c2min As Integer, ByVal c2max As Integer, ByVal c2minus As Integer, ByVal c2plus As Integer)
        Dim v As Integer
        Dim x As Integer
        For v = 1 To Len(holder)
                    x = Asc(holder.Substring(v - 1, 1))
                    c1 += x + v
                    c2 += x - v
                    While (c1 > c1max)
                        c1 -= c1minus
                    End While
                    While (c1 < c1min)
                        c1 += c1plus
                    End While
                    While (c2 > c2max)
                        c2 -= c2minus
                    End While
                    While (c2 < c2min)
                        c2 += c2plus
                    End While
        Next
    End Sub
    ''' <summary>
    ''' Returns 1 plus the number of camera keys that pass the group checksum, or 1 straight away
    ''' when there is no holder. It uses its own counter ranges, so a camera key is not checked the
    ''' way a main key is.
    ''' </summary>
    Public Function check_cam_licenses() As Integer
        Dim c1 As Integer
        Dim c2 As Integer
        Dim logof(loopc) As Integer
        Dim logo As String
        Dim w As Integer, z As Integer, v As Integer
        Dim y As Integer
        Dim liccount As Integer = 1
        Dim licvalid As Integer = 1
        If holder = "" Then
            Return licvalid
        End If
        UpdateChecksumCounters(c1, c2, 1, 15, 11, 2, 2, 12, 9, 3)
        ' liccount is one more than the number of keys read, so the loop visits one Nothing slot
        ' past the last stored key and skips it.
        liccount = liccount + read_cam_licenses(keys)
        Dim goodone As Boolean
        For w = 0 To liccount
            goodone = True
            If Not keys(w) Is Nothing Then
                ' y is reset once per key, not per group, so each group's expected check character
                ' also depends on every earlier group.
                y = 0
                For z = 1 To KeyRowCount
                    For v = 1 To loopc
                        ' Offset of character v in group z; for example, z = 2 and v = 1 gives
                        ' index 5, just past the first separator.
                        logo = keys(w).Substring((z - 1) * (loopc + 1) + v - 1, 1)
                        logof(v) = Asc(logo)
                    Next
                    For v = 1 To loopc - 1
                        ' Each character adds its code minus its position plus the group number;
                        ' the loops then bring y into 65..90, the codes of A to Z, by subtracting
                        ' c1 or adding c2.
                        y = y + logof(v) - v + z
                        While (y > 90)
                            y = y - c1
                        End While
                        While (y < 65)
                            y = y + c2
                        End While
                    Next
                    ' One mismatching group marks the key bad, but the remaining groups are still
                    ' read; a key shorter than 24 characters throws here with no handler in this
                    ' function.
                    If Not y = logof(loopc) Then
                        goodone = False
                    End If
                Next
                If goodone = True Then
                    licvalid = licvalid + 1
                End If
            End If
        Next
        check_cam_licenses = licvalid
    End Function
    ''' <summary>
    ''' Reads every camlic*.txt in the config directory and stores the text after "Camera License =
    ''' " into keys, starting at index 0. It returns how many keys it stored. A value already
    ''' present anywhere in keys triggers an error box and is not stored.
    ''' </summary>
    Public Function read_cam_licenses(ByRef keys() As String) As Integer
        Dim i As Integer
        Dim files(10) As String
        Dim newlic As Boolean
        Dim j As Integer
        Dim k As Integer = 0
        ' GetFiles replaces the preset array; when nothing matches it returns an empty array and
        ' the loop does not run.
        files = Directory.GetFiles(configdir(), "camlic*.txt")
        If debugactive Then
            logger.write("Reading " & configdir() & " files camlic*.txt")
        End If
        For i = 0 To files.GetUpperBound(0)
            If Not files(i) Is Nothing AndAlso files(i) > "" Then
                Try
                    If debugactive Then
                        logger.write("Read " & files(i))
                    End If
                    Dim text_buffer() As String
                    Dim lickey1 As String
                    ' The loop stops one short of the last piece after splitting, so a final line
                    ' with no trailing newline is never examined.
                    text_buffer = Split(readfile(files(i)), Environment.NewLine)

                    For j = 0 To UBound(text_buffer) - 1
                        If text_buffer(j).StartsWith("Camera License = ") Then
                            ' 17 is the length of the "Camera License = " prefix.
                            lickey1 = text_buffer(j).Substring(17, Len(text_buffer(j)) - 17)
                            newlic = False
                            Dim mk As Integer
                            For mk = 0 To 10
                                If Not keys(mk) Is Nothing Then
                                    If keys(mk) = lickey1 Then
                                        newlic = True
                                        ' Exit For only leaves the duplicate search; the duplicate
                                        ' is then skipped because newlic is True.
                                        MsgBox("Duplicated Cam License " & vbCrLf & lickey1 & vbCrLf & "Please don't try to cheat", MsgBoxStyle.Critical, "Camera License Error")
                                        Exit For
                                    End If
                                End If
                            Next
                            If newlic = False Then
                                keys(k) = lickey1
                                k = k + 1
                            End If
                        End If
                    Next

                Catch velf As Exception
                    ' An error in one file ends reading of that file only; keys stored before the
                    ' error stay, and later files are still read.
                    If debugactive Then
                        logger.write("camlic file error " & velf.Message & " " & velf.StackTrace)
                    End If
                End Try
            End If
        Next
        read_cam_licenses = k
    End Function
    ''' <summary>
    ''' Validates the main key in four groups of four characters using fixed counter limits that
    ''' only pull the counters down, never up. Each group's running sum restarts at zero. Success
    ''' sets hasflg; a mismatch or any exception empties holder and sets key to "DEMO".
    ''' </summary>
    Public Function calcpos2() As Boolean
        Dim c1 As Integer
        Dim c2 As Integer
        Dim v As Integer
        Dim x As Integer
        Dim valid As Boolean = False
        Try
            For v = 1 To Len(holder)
                x = Asc(holder.Substring(v - 1, 1))
                c1 = c1 + x + v
                c2 = c2 + x - v
                ' Starting from zero, each counter is only reduced from above, to 15 or less for
                ' c1 and 12 or less for c2; there is no lower bound here.
                While (c1 > 15)
                    c1 -= 10
                End While
                While (c2 > 12)
                    c2 -= 7
                End While
            Next
            Dim logof(4) As Integer
            Dim logo As String
            Dim w As Integer
            Dim z As Integer
            Dim y As Integer
            valid = True
            ' IsLicenseInvalid is cleared before the check runs and is not changed by its result.
            IsLicenseInvalid = Not valid
            For w = 1 To 4
                For z = 1 To 4
                    logo = key.Substring((w - 1) * 5 + z - 1, 1)
                    logof(z) = Asc(logo)
                Next
                ' Unlike calcpos and check_cam_licenses, y restarts for every group, so each check
                ' character depends only on its own group.
                y = 0
                For z = 1 To 3
                    y += logof(z) - z + w
                    While (y > 90)
                        y = y - c1
                    End While
                    While (y < 65)
                        y = y + c2
                    End While
                Next
                If Not y = logof(4) Then
                    valid = False
                End If
            Next
            hasflg = valid
        Catch emark As Exception
            If debugactive Then
                logger.write("this error is intentional: " & emark.Message)
            End If
            valid = False
        End Try
        If Not valid Then
            holder = ""
            key = "DEMO"
        End If
        Return valid
    End Function
    ''' <summary>
    ''' Validates the main key with counters from UpdateChecksumCounters. It first tries KeyRowCount
    ''' groups. If reading throws, for example on a key shorter than 24 characters, the inner Catch
    ''' checks loopk groups instead. On failure holder is emptied and key becomes "DEMO", which also
    ''' makes check_cam_licenses return 1 from then on.
    ''' </summary>
    Public Function calcpos() As Boolean
        Dim c1 As Integer
        Dim c2 As Integer
        Dim w As Integer
        Dim z As Integer
        Dim valid As Boolean = False
        Try
            UpdateChecksumCounters(c1, c2, 2, 23, 7, 4, 3, 8, 11, 6)

            Dim logof(loopc) As Integer
            ' valid starts True and is cleared only by a group whose check character does not
            ' match.
            valid = True
            Dim y As Integer
            Try
                Dim logo As String
                ' y is set once before the group loop, so sums carry from group to group.
                y = 0
                For w = 1 To KeyRowCount
                    For z = 1 To loopc
                        logo = key.Substring((w - 1) * (loopc + 1) + z - 1, 1)
                        logof(z) = Asc(logo)
                    Next
                    For z = 1 To loopc - 1
                        y += logof(z) - z + w
                        While (y > 90)
                            y = y - c1
                        End While
                        While (y < 65)
                            y = y + c2
                        End While
                    Next
                    If Not y = logof(loopc) Then
                        valid = False
                    End If
                Next
                ' A full-length key that passes sets both IsLicenseInvalid and hasflg to True.
                If valid Then
                    IsLicenseInvalid = True
                    hasflg = True
                End If
            Catch
                'leave an old key compatibly
                valid = True
                ' The flag is reset so that only the four-group pass decides the result; a
                ' mismatch found before the exception is discarded.
                IsLicenseInvalid = Not valid
                Dim logo As String
                ' The running sum restarts from zero for the four-group pass.
                y = 0
                For w = 1 To loopk
                    For z = 1 To loopc
                        logo = key.Substring((w - 1) * (loopc + 1) + z - 1, 1)
                        logof(z) = Asc(logo)
                    Next
                    For z = 1 To loopc - 1
                        y += logof(z) - z + w
                        While (y > 90)
                            y = y - c1
                        End While
                        While (y < 65)
                            y = y + c2
                        End While
                    Next
                    If Not y = logof(loopc) Then
                        valid = False
                    End If
                Next
                ' In this path hasflg follows the result and IsLicenseInvalid stays False.
                hasflg = valid

            End Try
        Catch emark As Exception
            If debugactive Then
                logger.write("this error is intentional: " & emark.Message)
            End If
            valid = False
        End Try
        ' holder and key are changed only on failure; a valid key keeps the values gepos read.
        If Not valid Then
            holder = ""
            key = "DEMO"
        End If
        Return valid
    End Function
    ''' <summary>
    ''' Loads holder and key from license.txt in the config directory, or from the start path when
    ''' that file is missing. Both are cleared first, so with no file they stay empty. This must run
    ''' before calcpos or calcpos2, which read these fields.
    ''' </summary>
    Public Sub gepos()
        holder = ""
        key = ""
        Dim i As Integer
        Dim lfile As String
        lfile = configdir() & "\license.txt"
        If Not File.Exists(lfile) Then
            'older versions used the program directory
            'use that if config file not found
            lfile = startpath & "license.txt"
            If debugactive Then
                logger.write("license.txt found in " & startpath & " instead of " & configdir())
            End If
        End If
        If File.Exists(lfile) Then
            Try
                Dim text_buffer() As String
                ' The last split piece is skipped; if a prefix appears on several lines, the later
                ' line wins.
                text_buffer = Split(readfile(lfile), Environment.NewLine)
                For i = 0 To UBound(text_buffer) - 1
                        If text_buffer(i).StartsWith("License Holder = ") Then
                            ' 17 and 14 are the lengths of the "License Holder = " and "License
                            ' Key = " prefixes.
                            holder = text_buffer(i).Substring(17, Len(text_buffer(i)) - 17)
                        ElseIf text_buffer(i).StartsWith("License Key = ") Then
                            key = text_buffer(i).Substring(14, Len(text_buffer(i)) - 14)
                        End If
                Next
            Catch velf As Exception
                If debugactive Then
                    logger.write("lic file error " & velf.Message)
                End If
                ' A read error leaves whatever holder or key had been parsed before it.
                MsgBox("License Error in " & lfile, MsgBoxStyle.Information, "License Check")
            End Try

        End If
    End Sub
    Public Function licensestring() As String
        Return holder & " " & key
    End Function
    ''' <summary>
    ''' Posts a form-encoded report to logispherecgi &amp; status and reads the reply. The report
    ''' covers key, holder, active camera devices, running PTZ devices, camera keys, config fields
    ''' and machineid. It returns 0 when done, 99 when there is nothing to send, 10 on processing
    ''' errors, 1 or 25 on connection failure, 40 on failed verification, and 20 or 50 from
    ''' show_msg. "firstrequest" is sent as "request" with an extra flag.
    ''' </summary>
    Function Sendlicense(ByVal status As String) As Integer
        ' Static, so it persists between calls: start, list or unlist set it, and only the next
        ' "stop" is actually sent.
        Static modnow As Boolean
        Dim timeout As Integer = 60
        Dim oo As Integer = 0
        Dim dressing As String
        Dim logoff As String
        Dim lagier As String
        Dim logfile As String
        Dim ddd As Integer
        dressing = System.Uri.HexEscape("&"c)
        logoff = System.Uri.HexEscape("\"c) & System.Uri.HexEscape("\"c)
        lagier = System.Uri.HexEscape("#"c)
        logfile = "\'"
        Dim webdoc As String
        Dim nocams As Integer = 0
        Dim nodev As Integer = 0
        Dim novserver As Integer = 0
        Dim cams As String
        Dim webdocr As WebRequest
        Dim webdocrstr As Stream
        Dim encode As System.Text.ASCIIEncoding
        Dim postdata2 As Byte()
        Dim wurll As Uri
        Dim submit As String = ""
        Dim firstrequest As Boolean = False
        Dim dosend As Boolean = False
        Dim licstate As String
        If status = "firstrequest" Then
            firstrequest = True
            status = "request"
        End If

        Dim d As String = ""
        Dim par As String = ""
        Dim dev As String = ""
        Dim p As String = ""
        cams = ""
        Dim cam As String
        Dim keyholder As String = get_key()
        Dim licstatein As String = Trim(Join(keys, " "))
        ' IndexOf > 0 requires "Pro" to appear after the first character; a match at position 0
        ' does not count.
        If config.Projectinfo.IndexOf("Pro") > 0 Then
            submit = "&pro=1"
        End If
        Dim tcur As DateTime
        tcur = Now
        Dim years As Integer
        Dim months As Integer
        Dim aaa As String

        ' The current second becomes the years and months values used later as the handshake wrap
        ' amounts. For second 55: CInt(5.5) rounds to 6 years, months is -5, the loop raises
        ' months to 1 and second to 61, and "61" is sent as key=. Second 7 becomes 17, giving
        ' years 2, then months 1 and "21".
        Dim second As Integer = tcur.Second
        If second < 10 Then second += 10
        years = CInt(second / 10)
        months = second - 10 * years
        While months <= 0
            months = months + 1
            second = second + 1
        End While
        aaa = String.Format("{0:D2}", second)
        Try
            Dim i As Integer = 0
            Dim cstruc As VideoCaptureForm.camstruc
            Dim ptzstruc As VideoCaptureForm.PtzSettings
            Dim vserverstruc As VideoCaptureForm.vserverstruc
            ' Visits camera slots 0 through 10; empty slots are skipped.
            Do
                If Not fvcx(i) Is Nothing Then
                    cstruc = fvcx(i).cam_property
                    If cstruc.active Then
                        nocams = nocams + 1
                        ' Str puts a leading space before non-negative numbers, and Trim removes
                        ' it.
                        cams = cams + Trim(Str(i)) + ","
                        cstruc = fvcx(i).cam_property
                        cam = cstruc.camdevice
                        ' Keeps the device text before the last '-'; a device without '-' makes
                        ' Substring throw, and the outer Catch returns 10.
                        par = cam.Substring(0, cam.LastIndexOf("-"))
                        p = p + par + ","
                    End If
                    ptzstruc = fvcx(i).ptz_property
                    If ptzstruc.ptzrunning Then
                        nodev = nodev + 1
                        ptzstruc = fvcx(i).ptz_property
                        d = ptzstruc.tpdevice
                        ' These characters become spaces, which are later turned into '+'.
                        d = d.Replace("&", " ")
                        d = d.Replace("\", " ")
                        d = d.Replace("{", " ")
                        d = d.Replace("}", " ")
                        d = d.Replace("#", " ")
                        dev = dev + d + ","
                    End If
                    vserverstruc = fvcx(i).vserver_property
                    If vserverstruc.vserverrunning Then
                        novserver = novserver + 1
                    End If
                End If
                i = i + 1
            Loop While i <= 10
            ' Drops the trailing comma only when the list is longer than two characters; cams
            ' keeps its trailing comma.
            If p.Length > 2 Then
                p = p.Substring(0, p.Length - 1)
            End If
            If dev.Length > 2 Then
                dev = dev.Substring(0, dev.Length - 1)
            End If

            webdoc = "license=" & keyholder & _
                       "&key=" & aaa & _
                       "&ver=2.0.8" & _
                       submit & _
                       "&owner=" & get_holder() & _
                       "&cam=" & p & _
                       "&dev=" & dev & _
                       "&ckeys=" & licstatein & _
                       "&email=" & config.Email & _
                       "&name=" & config.UserName & _
                       "&wcu=" & config.LogiSphereURL & _
                       "&listed=" & config.Listed.ToString & _
                       "&wch=" & config.WebCamPage & _
                       "&wct=" & config.WebCamText & _
                       "&wcp=" & config.WebCamPic & _
                       "&wcn=" & config.WebCamName & _
                       "&cs=" & Trim(Str(nocams)) & Trim(Str(nodev)) & Trim(Str(novserver)) & _
                       "&cams=" & cams & _
                       "&id=" & machineid
            ' Null characters and spaces become '+', the form encoding for a space; no other
            ' escaping is applied to the values.
            webdoc = webdoc.Replace(vbNullChar, "+")
            webdoc = webdoc.Replace(" ", "+")
            Dim qstring As String
            qstring = logispherecgi & status
            Select Case status
                Case "start", "list", "unlist"
                    modnow = True
                    dosend = True
                    ' Only start, list and unlist append the release marker.
                    webdoc = webdoc & "&release=Release: 2007-01-18"
                Case "stop"
                    If modnow Then
                        modnow = False
                        dosend = True
                    End If
                Case "request"
                    dosend = True
                    If config.GetRegistration Then
                        webdoc = webdoc & "&reg=1"
                        If firstrequest Then
                            webdoc = webdoc & "&first=1"
                        End If
                    End If
                    If config.GetUpdateInfo Then
                        webdoc = webdoc & "&ui=1"
                    End If
                Case "continue"
                    dosend = True
            End Select
            ' This is reached by a "stop" that had no earlier start, list or unlist, or by an
            ' unknown status.
            If Not dosend Then
                If debugactive Then
                    logger.write(status & " nothing to do")
                End If
                Sendlicense = 99
                Exit Function
            End If

            ' ASCIIEncoding turns any non-ASCII character into '?'.
            encode = New System.Text.ASCIIEncoding 'Use UTF8Encoding for XML data

            postdata2 = encode.GetBytes(webdoc)
            wurll = New Uri(qstring)
        Catch gustl As Exception
            If debugactive Then
                logger.write("lic send error " & gustl.Message)
            End If
            MsgBox("Please inform support@camserver.example " & vbCrLf & "and include the following information " & vbCrLf & gustl.Message & vbCrLf & gustl.StackTrace, _
            MsgBoxStyle.Critical, "Error processing ServerUrl")
            Sendlicense = 10
            Exit Function
        End Try
        Dim velo As StreamReader

        Try
            webdocr = System.Net.WebRequest.Create(wurll)
            webdocr.Method = "POST"
            webdocr.ContentType = "application/x-www-form-urlencoded"
            If status = "stop" Then
                ' "stop" waits at most 2 seconds; all other statuses wait up to timeout seconds.
                webdocr.Timeout = 2000
            Else
                webdocr.Timeout = timeout * 1000
            End If

            'send
            webdocrstr = webdocr.GetRequestStream()
            webdocrstr.Write(postdata2, 0, postdata2.Length)
            webdocrstr.Close()
            'wait for answer
            Dim webdocresp As WebResponse
            ' Errors while getting the response, including web errors, are handled here and return
            ' 10. The WebException handler below therefore sees only failures from creating or
            ' writing the request.
            Try
                webdocresp = webdocr.GetResponse
            Catch firstrefused As Exception
                Sendlicense = 10
                If debugactive Then
                    logger.write("SendLicense exception " & firstrefused.Message)
                End If
                Exit Function
            End Try
            velo = New StreamReader(webdocresp.GetResponseStream(), Encoding.ASCII)
            licstate = velo.ReadToEnd()
            velo.Close()
        Catch bo As WebException
            UpdateServerLog = "Internet Access: " & bo.Message
            If debugactive Then
                logger.write("lic streamreader web " & bo.Message)
            End If
            oo = 1
            ' Only a start with Listed enabled shows the message box and returns 25; other
            ' connection failures return 1.
            If status = "start" And config.Listed Then
                MsgBox("Could not connect to " & vbCrLf & "camserver.example" & vbCrLf & vbCrLf & "Unable to list your camera" & vbCrLf & vbCrLf & _
                "uncheck 'Listed' in 'Options' to " & vbCrLf & "run the webserver without " & vbCrLf & "a internet connection", _
                MsgBoxStyle.Critical, "Not listed")
                oo = 25
            End If
            Sendlicense = oo
            Exit Function
        Catch lausbub As Exception
            If debugactive Then
                logger.write("lic streamreader error " & lausbub.Message)
            End If
            UpdateServerLog = "License verification: " & lausbub.Message
            Sendlicense = 10
            Exit Function
        End Try

        Try
            Select Case status
                Case "stop"
                    ' TimerContinue must exist here; if it is Nothing, the outer Catch returns 10.
                    FormMain.TimerContinue.Stop()
                    FormMain.TimerContinue.Dispose()
                    FormMain.TimerContinue = Nothing
                Case "start", "list", "unlist"
                        ' The handshake is checked for any non-empty key, including "DEMO".
                        If key > "" Then
                            ' years and months are passed as the downward and upward wrap amounts,
                            ' so the reply's key must be built from the same key= value that was
                            ' sent.
                            ddd = verify_handshake(licstate, years, months)
                            If ddd > 0 Then
                                Sendlicense = ddd
                                Exit Function
                            End If
                        End If

                        Try
                            ddd = show_msg(licstate)
                            If ddd > 0 Then
                                Sendlicense = ddd
                                Exit Function
                            End If

                            ' A reply that mentions "License" must contain "License ok"; a reply
                            ' that never mentions it passes.
                            If licstate.IndexOf("License") > -1 Then
                                If licstate.IndexOf("License ok") <= -1 Then
                                    If debugactive Then
                                        logger.write("license confirmation failed")
                                    End If
                                    Sendlicense = 40
                                    Exit Function
                                End If
                            End If
                            ' The continue timer is only created after a start, list or unlist
                            ' reply has passed every check.
                            FormMain.TimerContinue = New System.Timers.Timer()
                            FormMain.TimerContinue.Interval = timercontinueinterval
                            FormMain.TimerContinue.Start()
                            Return 0
                        Catch peter As Exception
                            If debugactive Then
                                logger.write("web start error " & peter.Message)
                            End If
                            Sendlicense = 10
                            Exit Function
                        End Try
                    ' "continue" has no case here, so after a successful post the function ends
                    ' with its default value 0.
                    Case "request"
                        ddd = show_msg(licstate)
                        If ddd > 0 Then
                            Sendlicense = ddd
                            Exit Function
                        End If
                        Sendlicense = 0
                        Exit Function
                End Select
            Catch joan As Exception
            If debugactive Then
                logger.write("startup error " & joan.Message)
            End If
            'Server send - parsestate error (code 10)
            Sendlicense = 10
        End Try
    End Function
    ''' <summary>
    ''' Takes the text between &lt;msg&gt; and &lt;/msg&gt; in the reply. It returns 0 when there is
    ''' no message or a URL message ending in continue, 20 after showing an information message, and
    ''' 50 for any stop message or error. Because 5 is added to the first position, msgs is never
    ''' -1, so only the &lt;/msg&gt; position decides whether a message is handled. A position above
    ''' 32767 overflows CShort outside the Try.
    ''' </summary>
    Function show_msg(ByVal strTemp As String) As Integer
        Dim msgs As Short
        Dim msge As Short
        msgs = CShort(strTemp.IndexOf("<msg>") + 5)
        msge = CShort(strTemp.IndexOf("</msg>"))
        If (msge > -1) And (msgs > -1) Then
            Try
                Dim showmsg As String
                showmsg = strTemp.Substring(msgs, CShort(msge - msgs))

                ' URL form: the message must contain the fixed site address and " stop" or "
                ' continue" after its first character. The first space-separated token is opened,
                ' and the second decides the result.
                If (showmsg.IndexOf("http://www.camserver.example") > -1) And ((showmsg.IndexOf(" stop") > 0) Or (showmsg.IndexOf(" continue") > 0)) Then
                    Try
                        Dim myres() As String
                        ReDim myres(1)
                        myres = Split(showmsg, " ")
                        Try
                            If myres(0).StartsWith("http://") Or myres(0).StartsWith("https://") Then
                                System.Diagnostics.Process.Start(myres(0))
                            End If
                        Catch allgemein As Exception
                            If debugactive Then
                                logger.write("msg error: ma(0) " & allgemein.Message)
                            End If
                            MsgBox("I was not able to show " & myres(0), MsgBoxStyle.Information, "Error showing URL")
                        End Try
                        ' The comparison is exact; a missing second token throws and returns 50,
                        ' and any other second token returns 0.
                        If myres(1) = "stop" Then
                            Return 50
                        End If
                        Return 0
                    Catch serr1 As Exception
                        If debugactive Then
                            logger.write("msg1 error " & serr1.Message)
                        End If
                        Return 50
                    End Try
                Else
                    If debugactive Then
                        logger.write("server msg " & showmsg)
                    End If
                    ' A plain message ending in "stop" has every "stop" removed before it is
                    ' shown, and it returns 50.
                    If showmsg.EndsWith("stop") Then
                        showmsg = showmsg.Replace("stop", "")
                        MsgBox(showmsg, MsgBoxStyle.Critical, "LogiSphere Server Message")
                        Return 50
                    End If
                        MsgBox(showmsg, MsgBoxStyle.Information, "LogiSphere Server Message")
                        Return 20
                End If
            Catch serr As Exception
                If debugactive Then
                    logger.write("msg2 error " & serr.Message)
                End If
                Return 50
            End Try
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Checks the text between &lt;key&gt; and &lt;/key&gt;: the last character must equal the
    ''' running sum of each earlier character's code minus its 1-based position. After each step the
    ''' sum is brought into 65..90 by subtracting c1 or adding c2. It returns 40 on a mismatch, 10
    ''' on an exception, and 0 otherwise, including when &lt;/key&gt; is missing.
    ''' </summary>
    Public Function verify_handshake(ByVal strTemp As String, ByVal c1 As Integer, ByVal c2 As Integer) As Integer
        Dim logof() As Integer
        Dim logo As String
        Dim keys As Short
        Dim keye As Short
        Dim x As Integer
        Dim v As Integer
        Dim y As Integer
        Try
            keys = CShort(strTemp.IndexOf("<key>") + 5)
            keye = CShort(strTemp.IndexOf("</key>"))
            ' keys is never -1 because 5 was added, so only the </key> position matters here.
            If keye > -1 And keys > -1 Then
                Dim logoe As String
                logoe = strTemp.Substring(keys, CShort(keye - keys))
                v = logoe.Length
                ReDim logof(v)
                For x = 1 To v
                    logo = logoe.Substring(x - 1, 1)
                    logof(x) = Asc(logo)
                Next
                y = 0
                For x = 1 To v - 1
                    y += logof(x) - x
                    ' With the second-55 example, c1 = 6 and c2 = 1, so each step moves y toward
                    ' 65..90 in steps of 6 down or 1 up.
                    While (y > 90)
                        y = y - c1
                    End While
                    While (y < 65)
                        y = y + c2
                    End While
                Next
                If Not y = logof(v) Then
                    If debugactive Then
                        logger.write("failed key verification: " & Str(c1) & logoe & Str(c2))
                    End If
                    MsgBox("Please inform support@camserver.example " & vbCrLf & "and include your license key", MsgBoxStyle.Critical, "Error on key verification")
                    Return 40
                End If
            End If
        Catch serr As Exception
            If debugactive Then
                logger.write("failed key verification " & serr.Message)
            End If
            MsgBox("Please inform support@camserver.example " & vbCrLf & "and include the following information " & vbCrLf & "failed key verification " & vbCrLf & serr.Message & vbCrLf & serr.StackTrace, _
            MsgBoxStyle.Critical, "Error")
            Return 10
        End Try
    End Function
End Module
