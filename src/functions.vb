Imports System.IO
Imports System.Net
Module functions

    ''' <summary>
    ''' Fill the online information to an array 
    ''' </summary>
    ''' <param name="onlinestat">Array to be used for storing online information</param>
    ''' <param name="onlinelink">Link to online availability file </param>
    ''' <param name="onlineavail">True if server online gets available</param>
    ''' <returns>Number of entries of online available products</returns>
    ''' <remarks></remarks>
    Function readonstat(ByRef onlinestat() As appver, ByVal onlinelink As String, ByRef onlineavail As Boolean) As Integer
        ' Reads the status text at onlinelink line by line into onlinestat and grows the array by
        ' one slot after every line. After N lines b is N and the array has N+1 elements, with the
        ' last one left empty. For three lines, indexes 0 to 3 are allocated and 3 is returned.
        Dim a As Integer
        Dim b As Integer
        Dim t As Integer
        Dim templine As String
        Dim tempst As String
        Dim s As StreamReader
        Dim sd As Stream
        b = 0
        ' Any failure lands in this Catch, which discards the count and reports the server as
        ' unavailable. That covers the request itself and a field that cannot be converted.
        Try
            Dim reqstat As WebRequest = WebRequest.Create(onlinelink)
            Using ores As WebResponse = reqstat.GetResponse()
                sd = ores.GetResponseStream()
                s = New StreamReader(sd)
                Do
                    templine = s.ReadLine
                    ' Each line is consumed left to right: the text before the first comma becomes
                    ' field t and the rest carries on. Once no comma remains, the whole remainder
                    ' is used, so a line with fewer than seven fields repeats its last value into
                    ' every later field. The description stops at its first comma.
                    For t = 0 To 6
                        a = InStr(templine, ",")
                        tempst = ""
                        If a <> 0 Then
                            tempst = Left(templine, a - 1)
                            templine = Mid(templine, a + 1)
                        Else
                            tempst = templine
                        End If
                        Select Case t
                            Case Is = 0
                                ' CInt and CBool throw on text they cannot convert. CBool reads
                                ' "True" and "False" as well as numbers such as "-1" and "0",
                                ' which is what updatestatfile writes.
                                onlinestat(b).sn = CInt(tempst)
                            Case Is = 1
                                onlinestat(b).name = tempst
                            Case Is = 2
                                onlinestat(b).version = tempst
                            Case Is = 3
                                onlinestat(b).installed = CBool(tempst)
                            Case Is = 4
                                ' path is an Integer, so the text is converted implicitly and must
                                ' be numeric.
                                onlinestat(b).path = tempst
                            Case Is = 5
                                onlinestat(b).isObsolete = CBool(tempst)
                            Case Is = 6
                                onlinestat(b).descr = tempst
                        End Select
                    Next
                    b = b + 1
                    ' ReDim Preserve keeps the earlier records while adding the slot for the next
                    ' line.
                    ReDim Preserve onlinestat(b)
                Loop Until s.EndOfStream = True
            End Using
        Catch ex As Exception
            b = 0
            onlineavail = False
            MessageBox.Show("Unable to download content", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        ' A count of one is treated like no data, so at least two lines are needed before
        ' onlineavail becomes True and the result is nonzero.
        If b > 1 Then
            onlineavail = True
            readonstat = b
        Else
            onlineavail = False
            readonstat = 0
        End If
    End Function
    ''' <summary>
    ''' Fill the offline information to an array 
    ''' </summary>
    ''' <param name="offlinestat">Array to be used for storing offline information</param>
    ''' <param name="offlinelink">Link to offline availability file</param>
    ''' <returns>Number of entries of offline available products</returns>
    ''' <remarks></remarks>
    Function readoffstat(ByRef offlinestat() As appver, ByVal offlinelink As String) As Integer
        ' Uses the same parsing as readonstat, but reads a local file path and has no error
        ' handling. A missing file or an unconvertible field throws to the caller.
        Dim a As Integer
        Dim b As Integer
        Dim t As Integer
        Dim templine As String
        Dim tempst As String

        Using n As StreamReader = New StreamReader(offlinelink)
            Do
                templine = n.ReadLine
                For t = 0 To 6
                    a = InStr(templine, ",")
                    tempst = ""
                    If a <> 0 Then
                        tempst = Left(templine, a - 1)
                        templine = Mid(templine, a + 1)
                    Else
                        tempst = templine
                    End If

                    Select Case t
                        Case Is = 0
                            offlinestat(b).sn = CInt(tempst)
                        Case Is = 1
                            offlinestat(b).name = tempst
                        Case Is = 2
                            offlinestat(b).version = tempst
                        Case Is = 3
                            offlinestat(b).installed = CBool(tempst)
                        Case Is = 4
                            offlinestat(b).path = tempst
                        Case Is = 5
                            offlinestat(b).isObsolete = CBool(tempst)
                        Case Is = 6
                            offlinestat(b).descr = tempst
                    End Select
                Next
                b = b + 1
                ReDim Preserve offlinestat(b)
            Loop Until n.EndOfStream = True
        End Using


        ' As in readonstat, a single-line file yields 0.
        If b > 1 Then
            readoffstat = b
        Else
            readoffstat = 0
        End If
    End Function
    ''' <summary>
    ''' Updates the offline information according to online or to offline data
    ''' </summary>
    ''' <param name="onlinestat">Online info array</param>
    ''' <param name="offlinestat">Offline info array</param>
    ''' <param name="onlineavail">If is true it works as online update. If false, works as offline update</param>
    ''' <param name="offlinelink">Link to the status.csv file. It must be native offline file (for offline update)</param>
    ''' <param name="count">Number of available programs (online or offline depending on previous parameter)</param>
    ''' <param name="offlinecount">Always represents the ammount of programs avaiable offline</param>
    ''' <returns></returns>
    Function updatestatfile(ByVal onlinestat() As appver, ByVal offlinestat() As appver, ByVal onlineavail As Boolean, ByVal offlinelink As String, ByVal count As Integer, ByVal offlinecount As Integer) As Boolean
        ' Rewrites the file at offlinelink from scratch, since append is False. Each record
        ' becomes one comma-separated line in the order sn, name, version, installed, path,
        ' isObsolete, descr, which is the order both readers expect.
        Dim tempFile As String
        ' Starts as ",0" and is replaced only inside the name-matching loop. With offlinecount of
        ' zero, each line keeps the previous line's value, or ",0" for the first line.
        Dim tempstat As String = ",0"
        Dim i As Integer
        Dim j As Integer
        Using s1 As StreamWriter = New StreamWriter(offlinelink, False)
            If onlineavail = True Then
                For i = 0 To count - 1
                    ' FormatNumber with no decimals and no digit grouping writes 1234 rather than
                    ' 1,234, so a number never adds a comma to the line.
                    tempFile = FormatNumber(onlinestat(i).sn, 0, True, False, False) & "," & onlinestat(i).name
                    tempFile = tempFile & "," & onlinestat(i).version
                    ' Installed state is carried over from the offline record with the same name,
                    ' so an online refresh keeps what is installed. A product absent offline takes
                    ' the online value.
                    For j = 0 To offlinecount - 1
                        If onlinestat(i).name = offlinestat(j).name Then
                            ' A Boolean formats as -1 for True and 0 for False, and CBool reads
                            ' both back correctly.
                            tempstat = "," & FormatNumber(offlinestat(j).installed, 0, True, False, False)
                            Exit For
                        Else
                            tempstat = "," & FormatNumber(onlinestat(i).installed, 0, True, False, False)
                        End If
                    Next
                    tempFile = tempFile & tempstat
                    tempFile = tempFile & "," & FormatNumber(onlinestat(i).path, 0, True, False, False)
                    tempFile = tempFile & "," & FormatNumber(onlinestat(i).isObsolete, 0, True, False, False)
                    tempFile = tempFile & "," & onlinestat(i).descr
                    s1.WriteLine(tempFile)
                Next i
            Else
                ' Offline mode writes offlinestat back unchanged, so count must not exceed the
                ' number of filled records.
                For i = 0 To count - 1
                    tempFile = FormatNumber(offlinestat(i).sn, 0, True, False, False) & "," & offlinestat(i).name
                    tempFile = tempFile & "," & offlinestat(i).version
                    tempFile = tempFile & "," & FormatNumber(offlinestat(i).installed, 0, True, False, False)
                    tempFile = tempFile & "," & FormatNumber(offlinestat(i).path, 0, True, False, False)
                    tempFile = tempFile & "," & FormatNumber(offlinestat(i).isObsolete, 0, True, False, False)
                    tempFile = tempFile & "," & offlinestat(i).descr
                    s1.WriteLine(tempFile)
                Next i
            End If
        End Using 's1

        ' Returns True whenever no exception escapes; write errors propagate to the caller.
        Return True

    End Function
    ''' <summary>
    ''' Generates the listview row according to stat for given record and software
    ''' </summary>
    ''' <param name="onlinestat"></param>
    ''' <param name="offlinestat"></param>
    ''' <param name="onlineaval"></param>
    ''' <param name="r">Number of record of software to clasify</param>
    ''' <returns>A string array with info about one software</returns>
    ''' <remarks>DO NOT EVEN THINK OF ENTERING AN INVALID RECORD NUMBER. IT WILL MESS ALL UP! and badly</remarks>
    Function updatelist(ByVal onlinestat() As appver, ByVal offlinestat() As appver, ByVal onlineaval As Boolean, ByVal r As Integer, ByRef tmprow() As String) As Boolean
        ' Fills the seven columns of one list row: 0 is a fixed "0", 1 the name, 2 the
        ' description, 3 the installed version, 4 the online version, 5 the status and 6 the
        ' record index as text. tmprow must have at least seven elements.
        tmprow(0) = "0"
        tmprow(1) = offlinestat(r).name
        tmprow(2) = offlinestat(r).descr
        tmprow(4) = "Not Available" 'online version
        tmprow(5) = "0"
        tmprow(6) = CStr(r)

        If offlinestat(r).installed = True Then
            tmprow(3) = offlinestat(r).version
        Else : tmprow(3) = "Not Installed"

        End If 'instalado
        ' The same index r is read from both arrays, so onlinestat and offlinestat must list
        ' products in the same order.
        If onlineaval = True Then
            tmprow(4) = onlinestat(r).version
        End If
        ' Status 1 means the installed version text equals the online version text, and "Not
        ' Installed" never equals "Not Available". For example, installed "1.2" with online "1.2"
        ' gives 1, while online "1.3" leaves 0.
        If tmprow(3) = tmprow(4) Then
            tmprow(5) = "1"
        End If
        ' Obsolete overrides the version check, so an obsolete product always shows status 2.
        If offlinestat(r).isObsolete Then
            tmprow(5) = "2"
        End If
        Return True
    End Function
    Function CreateShortCut(ByVal appexe As String, ByVal startup As Boolean, ByVal descr As String) As Boolean
        Dim shellobj As IWshRuntimeLibrary.WshShell
        Dim shortcutpath As String
        ' Creates a .lnk through the Windows Script Host shell object. In startup mode the
        ' shortcut goes to the current user's Startup folder under a fixed name. Otherwise it goes
        ' into a fixed subfolder of the all-users Start Menu Programs folder, named after descr.
        shellobj = CreateObject("WScript.Shell")
        Dim programsfolder As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonStartMenu) & "\Programs"
        If startup Then
            shortcutpath = Environment.GetFolderPath(Environment.SpecialFolder.Startup) & "\" & "PelreRo Utilities Manager.lnk"
        Else
            shortcutpath = programsfolder & "\PelreRo Software" & "\" & descr & ".lnk"
        End If
        Dim link As IWshRuntimeLibrary.WshShortcut = shellobj.CreateShortcut(shortcutpath)
        link.TargetPath = appexe
        ' Uses icon index 0 of the executable itself.
        link.IconLocation = appexe & ",0"
        link.Description = descr
        link.Save()
        ' Returns True whenever Save does not throw.
        CreateShortCut = True
    End Function
    Public Function GetFileInfo(ByVal filename As String) As String
        Dim fileInfo As FileVersionInfo
        Dim fileVersion As String
        ' Any failure yields the string "Error" instead of an exception. This includes a file with
        ' no product version, where ProductVersion is Nothing and ToString throws.
        Try
            fileInfo = FileVersionInfo.GetVersionInfo(filename)
            fileVersion = fileInfo.ProductVersion.ToString()
        Catch ex As Exception
            Return "Error"
        End Try
        Return fileVersion
    End Function
    Function downloadapp(ByVal applink As String, ByVal appfile As String) As Boolean

        Try
            ' FileMode.Create truncates an existing file with the same name.
            Dim fstr As New FileStream(appfile, FileMode.Create)
            Using bw As New BinaryWriter(fstr)
                Dim client = New WebClient
                Using strm = client.OpenRead(applink)
                    Dim br = New BinaryReader(strm)
                    While br.PeekChar <= -1
                        bw.Write(br.ReadByte())
                    End While
                    strm.Close()
                    br.Close()
                End Using
            End Using
            downloadapp = True
            fstr.Dispose()
        Catch ex As EndOfStreamException
            downloadapp = True
        Catch ex As Exception
            downloadapp = False
        End Try
    End Function

    Function DefineInstallPath(ByVal actualapp As appver, ByVal paths() As String, ByVal ms8avail As Boolean, ByVal ms5avail As Boolean) As String
        ' The first character of sn, taken as text, picks the install target; for example, sn 2045
        ' gives "2". A negative sn gives "-" and falls to Case Else.
        Dim ty As String = Left(actualapp.sn, 1)
        Select Case ty
            ' Types 2 and 3 install into their own folder, paths(0) plus the name, created if
            ' missing. Because paths(0) is joined directly, it must end with a separator; the
            ' returned path ends with a backslash.
            Case Is = "2"
                ' The name is validated before it is used as a folder name. The ArgumentException
                ' is not caught here and reaches the caller.
                CheckInstallFolderName(actualapp.name)
                If Not System.IO.Directory.Exists(paths(0) & actualapp.name) Then
                    System.IO.Directory.CreateDirectory(paths(0) & actualapp.name)
                End If
                DefineInstallPath = paths(0) & actualapp.name & "\"
                Dim _processes() As Process
                Dim oneProcess As Process
                ' Running processes whose name equals the product name are killed so their files
                ' can be replaced.
                _processes = Process.GetProcessesByName(actualapp.name)
                For Each oneProcess In _processes
                    oneProcess.Kill()
                Next oneProcess
            Case Is = "3"
                ' Type 3 requires ms8avail; without it, "ERROR8" is returned and no folder is
                ' created and no process is killed.
                If ms8avail = True Then
                    CheckInstallFolderName(actualapp.name)
                    If Not System.IO.Directory.Exists(paths(0) & actualapp.name) Then
                        System.IO.Directory.CreateDirectory(paths(0) & actualapp.name)
                    End If
                    DefineInstallPath = paths(0) & actualapp.name & "\"
                    Dim _processes() As Process
                    Dim oneProcess As Process
                    _processes = Process.GetProcessesByName(actualapp.name)
                    For Each oneProcess In _processes
                        oneProcess.Kill()
                    Next oneProcess
                Else
                    DefineInstallPath = "ERROR8"
                End If

            ' Types 6 and 7 return the shared paths(1) and paths(3), also gated on ms8avail, and
            ' type 7 needs paths to have four entries. Type 5 returns paths(2), gated on ms5avail,
            ' or "ERROR5".
            Case Is = "6"
                If ms8avail = True Then
                    DefineInstallPath = paths(1)
                Else
                    DefineInstallPath = "ERROR8"
                End If

            Case Is = "7"
                If ms8avail = True Then
                    DefineInstallPath = paths(3)
                Else
                    DefineInstallPath = "ERROR8"
                End If

            Case Is = "5"
                If ms5avail = True Then
                    DefineInstallPath = paths(2)
                Else
                    DefineInstallPath = "ERROR5"
                End If

            Case Is = "1"
                DefineInstallPath = paths(0)

            ' Type 1 and any other leading character install straight into paths(0).
            Case Else
                DefineInstallPath = paths(0)
        End Select

    End Function

    Private Sub CheckInstallFolderName(ByVal name As String)
        ' Rejects ".", ".." and names containing characters invalid in a file name, so the name
        ' stays a single folder component. A null or empty name passes without error.
        If Not String.IsNullOrEmpty(name) AndAlso (name = "." OrElse name = ".." OrElse name.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0) Then
            Throw New ArgumentException("Invalid product name: " & name)
        End If
    End Sub

End Module
