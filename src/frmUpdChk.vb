Imports System.IO
Imports System.Net


''' <summary>
''' Form that compares installed utilities and macro files with a status list downloaded from the
''' web, then installs, updates or removes them. Its state is held in two parallel appver arrays:
''' offlinestat for local records and onlinestat for the online list. In both arrays entry 0 is the
''' manager program and entries from 1 up are listed as grid rows. Every action follows the same
''' cycle: change offlinestat, save it with updatestatfile, then rebuild DGV through updatelist. A
''' new grid is filled from the saved status, BTcheck reads the online list, and BTupd starts a
''' background worker that downloads, extracts with 7za.exe and records the checked rows.
''' </summary>
Public Class frmUpdChk

    ''' <summary>
    ''' The caller sets these before the form loads, because Load builds the install paths from
    ''' homepath, workspaces8 and programfiles.
    ''' </summary>
    Public homepath As String
    Public workspaces8 As String
    Public ms8avail As Boolean
    Public ms5avail As Boolean
    Public statusfile As String
    Public settingfile As String
    Public zipapp As String

    Public linkmain As String
    Public linkstat As String
    Public offlinecount As Integer
    Public programfiles As String

    Public appavail As Integer
    ''' <summary>
    ''' Holds a single empty entry until BTcheck_Click fills it from linkstat.
    ''' </summary>
    Public onlinestat(0) As appver
    ''' <summary>
    ''' An array assignment, so at creation this refers to the same array as frmHide.offlinestat and
    ''' changes made here are visible through it.
    ''' </summary>
    Public offlinestat() As appver = frmHide.offlinestat
    Public onlinecount As Integer = 0
    ''' <summary>
    ''' Only slots 0 to 3 and 9 are filled. An appver.path of 0, 1 or 2 chooses slot 0, 1 or 2 when
    ''' files are removed, and slot 9 is the folder that holds 7za.exe.
    ''' </summary>
    Public paths(9) As String
    ''' <summary>
    ''' Set by readonstat. While it is False the grid lists only installed utilities.
    ''' </summary>
    Public onlineaval As Boolean = False

    Private Sub frmUpdChk_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim templist(6) As String

        Me.Icon = My.Resources.MoonStar1

        BTupd.Enabled = False
        onlineaval = False

        ' Each folder ends with a backslash so that a name can be appended directly, for example
        ' paths(0) & name & "\" & name & ".exe".
        paths(0) = homepath & "\"
        paths(1) = workspaces8 & "\System\Macros\"
        paths(2) = "C:\WIN32APP\ustation\macros\"
        paths(3) = workspaces8 & "\System\Vba\"
        paths(9) = programfiles & "\PelreRo Software\Utilities Manager\"

        'Check if offline utility has changed version
        Dim h As Integer
        Dim a As appver
        Dim latestver As String
        Dim newver As String
        Dim i As Integer
        ' Brings the stored versions of installed path-0 programs in line with their exe files
        ' before anything is shown, so the grid reflects what is actually on disk.
        For i = 0 To offlinecount - 1

            a = offlinestat(i)
            'check only "otherprogram" options
            If a.installed = True And a.path = 0 Then
                latestver = a.version
                newver = GetFileInfo(paths(0) & a.name & "\" & a.name & ".exe")
                ' GetFileInfo returns the text "Error" when it cannot read a version, and in that
                ' case the stored version is left unchanged.
                If latestver <> newver And newver <> "Error" Then
                    offlinestat(i).version = newver
                End If
            End If
        Next

        ' Called with offlinecount as both counts because no online list has been read yet.
        updatestatfile(onlinestat, offlinestat, onlineaval, statusfile, offlinecount, offlinecount)
        DGV.RowCount = 0
        DGV.Rows.Clear()

        ' Starts at 1 so the manager's own entry 0 never becomes a row.
        For h = 1 To offlinecount - 1
            ' updatelist fills templist with the seven cells for entry h. BTremove_Click later
            ' depends on cell 0 being the check state, cell 5 the status code and cell 6 the
            ' offlinestat index.
            updatelist(onlinestat, offlinestat, onlineaval, h, templist)
            If onlineaval = True Then
                DGV.Rows.Add(templist)
            Else
                If offlinestat(h).installed = True Then DGV.Rows.Add(templist)
            End If
        Next

    End Sub

    Private Sub BTcheck_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BTcheck.Click
        Dim offlinerecords As Integer
        Dim templist(6) As String
        offlinerecords = 0
        onlinecount = 0
        Lstat.Text = "Search for updates..."

        'Read online status
        onlinecount = readonstat(onlinestat, linkstat, onlineaval)        'Online status read into onlinestat(onlinecount)
        offlinerecords = readoffstat(offlinestat, statusfile)

        ' When the search succeeds, the status file is written using the online count. When it
        ' fails, only the local record count is used for both.
        If onlineaval = True Then
            Lstat.Text = "Search OK!"
            updatestatfile(onlinestat, offlinestat, onlineaval, statusfile, onlinecount, offlinerecords)
        Else
            Lstat.Text = "Search ERROR!"
            updatestatfile(onlinestat, offlinestat, onlineaval, statusfile, offlinerecords, offlinerecords)
        End If

        'update DGV
        DGV.Rows.Clear()

        If onlineaval = True Then
            Dim h As Integer
            ' When online, every online entry from 1 up is listed whether or not it is installed,
            ' so uninstalled utilities can be selected.
            For h = 1 To onlinecount - 1
                updatelist(onlinestat, offlinestat, onlineaval, h, templist)
                DGV.Rows.Add(templist)
            Next
            'check if there is a new version of Utilities Manager
            If onlinestat(0).version <> offlinestat(0).version Then
                Dim filename, url As String
                ' Entry 0 of each list is the manager itself, so any version text that differs,
                ' whether newer or older, offers a reinstall.
                If MessageBox.Show("A new version of Utilities Manager are available." + vbCrLf + "Do you want to install?", "Update", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                    url = "http://downloads.example/devtools/downloads/"
                    ' The installer is saved in homepath under a name that includes the online
                    ' version. For version 2.1 the file becomes ..._setup_2.1.exe, and the same
                    ' name is appended to the download URL.
                    filename = homepath & "\PelreRo_UtilitiesManager_setup_" & onlinestat(0).version & ".exe"
                    url = url & "PelreRo_UtilitiesManager_setup_" & onlinestat(0).version & ".exe"
                    Lstat.Text = "Downloading the update..."
                    If downloadapp(url, filename) = True Then
                        Lstat.Text = "Updating..."
                        Dim processstartinfo1 As New ProcessStartInfo
                        Dim process1 As New Process
                        processstartinfo1.FileName = filename
                        processstartinfo1.ErrorDialog = True
                        process1.StartInfo = processstartinfo1
                        process1.Start()
                        Dim managerprocesses() As Process
                        ' After starting the installer, every running process with this name is
                        ' ended, and then the form waits for the installer to exit.
                        managerprocesses = Process.GetProcessesByName("UtilitiesManager")
                        Dim oneProcess As Process
                        For Each oneProcess In managerprocesses
                            oneProcess.Kill()
                        Next
                        process1.WaitForExit()

                    End If
                End If
            End If
            ' Updating is only possible after a successful online search, because
            ' BgDownload_DoWork reads URLs and versions from onlinestat.
            BTupd.Enabled = True
        Else
            'offline stat
            'update DGV
            Dim h As Integer
            For h = 1 To offlinerecords - 1
                updatelist(onlinestat, offlinestat, onlineaval, h, templist)
                If onlineaval = True Then
                    DGV.Rows.Add(templist)
                Else
                    If offlinestat(h).installed = True Then DGV.Rows.Add(templist)
                End If
            Next
        End If


    End Sub

    Private Sub BTupd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BTupd.Click
        ' The grid and button stay disabled until BgDownload_RunWorkerCompleted enables them
        ' again, so the selection cannot change while the worker reads it.
        DGV.Enabled = False
        BTupd.Enabled = False
        Lstat.Text = "Applying the updates..."
        BgDownload.RunWorkerAsync()

    End Sub

    Private Sub DGV_CellFormatting(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellFormattingEventArgs) Handles DGV.CellFormatting
        Dim i As Integer

        ' Every row is recoloured on each formatting event, not only the row being formatted. Cell
        ' 5 holds the status code.
        For i = 0 To DGV.Rows.Count - 1
            If DGV.Rows(i).Cells(5).Value.ToString = "1" Then       'Up to date
                DGV.Rows(i).DefaultCellStyle.BackColor = Color.FromArgb(128, 255, 128)
            ElseIf DGV.Rows(i).Cells(5).Value.ToString = "2" Then   'No update available
                DGV.Rows(i).DefaultCellStyle.BackColor = Color.FromArgb(190, 190, 190)
            Else                                                    'Not installed, or another version available
                DGV.Rows(i).DefaultCellStyle.BackColor = Color.FromArgb(255, 255, 128)
            End If
        Next

    End Sub

    Private Sub BTremove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BTremove.Click
        Dim appfolder, shortcut As String
        ' Grid cells are copied into a 7 by 100 array, which limits this copy to 100 rows.
        Dim files(6, 99) As String
        Dim rownow As Integer = DGV.Rows.Count
        Dim i As Integer
        Dim templist(6) As String

        For i = 0 To rownow - 1
            files(0, i) = DGV.Rows(i).Cells(0).Value.ToString
            files(1, i) = DGV.Rows(i).Cells(1).Value.ToString
            files(2, i) = DGV.Rows(i).Cells(2).Value.ToString
            files(3, i) = DGV.Rows(i).Cells(3).Value.ToString
            files(4, i) = DGV.Rows(i).Cells(4).Value.ToString
            files(5, i) = DGV.Rows(i).Cells(5).Value.ToString
            files(6, i) = DGV.Rows(i).Cells(6).Value.ToString
        Next

        For i = 0 To rownow - 1
            ' Cell 0 is the check box. Cell 6 holds the index into offlinestat, so removal does
            ' not depend on the row's position.
            If CBool(files(0, i)) Then
                'remove files

                Select Case offlinestat(CInt(files(6, i))).path       'check path
                    ' Case 0 deletes the program's whole folder under homepath and its Start menu
                    ' shortcut, which is named after descr.
                    Case 0
                        'PelreRo program
                        appfolder = paths(0) & offlinestat(CInt(files(6, i))).name
                        Directory.Delete(appfolder, True)
                        shortcut = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonStartMenu) & "\Programs\PelreRo Software\" & offlinestat(CInt(files(6, i))).descr & ".lnk"
                        File.Delete(shortcut)
                    Case 1
                        'MS8 macros
                        Dim dinfo8 As DirectoryInfo = New DirectoryInfo(paths(1))
                        ' Macro entries are removed by prefix. For a name "Abc", every file in the
                        ' macro folder that starts with "Abc" is deleted.
                        Dim files8() As FileInfo = dinfo8.GetFiles(offlinestat(CInt(files(6, i))).name & "*.*")
                        Dim foundfiles8 As FileInfo
                        For Each foundfiles8 In files8
                            File.Delete(foundfiles8.FullName)
                        Next

                    Case 2
                        'MS5 macros
                        Dim dinfo5 As DirectoryInfo = New DirectoryInfo(paths(2))
                        Dim files5() As FileInfo = dinfo5.GetFiles(offlinestat(CInt(files(6, i))).name & "*.*")
                        Dim foundfiles5 As FileInfo
                        For Each foundfiles5 In files5
                            File.Delete(foundfiles5.FullName)
                        Next
                End Select
                ' The record is kept and only marked as not installed, so it can still be shown
                ' and installed again.
                offlinestat(CInt(files(6, i))).installed = False
            End If
        Next

        'update status file
        updatestatfile(onlinestat, offlinestat, onlineaval, statusfile, offlinecount, offlinecount)
        ' Setting RowCount to 0 as well as clearing the rows makes sure no old rows remain before
        ' the grid is rebuilt.
        DGV.RowCount = 0
        DGV.Rows.Clear()
        Dim h As Integer
        ' This rebuild takes its upper limit from the array bound, while the other rebuilds use
        ' offlinecount.
        For h = 1 To offlinestat.GetUpperBound(0) - 1
            updatelist(onlinestat, offlinestat, onlineaval, h, templist)
            If onlineaval = True Then
                DGV.Rows.Add(templist)
            Else
                If offlinestat(h).installed = True Then DGV.Rows.Add(templist)
            End If
        Next

    End Sub

    Private Sub BgDownload_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BgDownload.DoWork
        Dim adownloaded As Boolean
        Dim pathinst, url, zipout As String
        Dim files(6, 99) As String
        ' The grid is read once into a local array. Row i is then matched to onlinestat(i + 1),
        ' which assumes the rows follow the online list in order starting at entry 1.
        Dim rownow As Integer = DGV.Rows.Count
        Dim i As Integer
        Dim newver, filever As String

        For i = 0 To rownow - 1
            files(0, i) = DGV.Rows(i).Cells(0).Value.ToString
            files(1, i) = DGV.Rows(i).Cells(1).Value.ToString
            files(2, i) = DGV.Rows(i).Cells(2).Value.ToString
            files(3, i) = DGV.Rows(i).Cells(3).Value.ToString
            files(4, i) = DGV.Rows(i).Cells(4).Value.ToString
            files(5, i) = DGV.Rows(i).Cells(5).Value.ToString
            files(6, i) = DGV.Rows(i).Cells(6).Value.ToString
        Next

        For i = 0 To rownow - 1
            'file extraction
            If CBool(files(0, i)) Then
                ' The archive is named after the utility, so "Abc" is downloaded as Abc.zip and
                ' stored in homepath.
                url = "http://downloads.example/devtools/downloads/" & onlinestat(i + 1).name & ".zip"
                zipout = paths(0) & onlinestat(i + 1).name & ".zip"         'Destination file

                ' An EndOfStreamException from ReadByte counts as a finished download. Any other
                ' exception marks the item as failed and shows an error message.
                Try
                    'Create a new file
                    Dim fileStreamOutput As New FileStream(zipout, FileMode.Create)

                    ' Now create a BinaryWriter object to write binary data   
                    ' into the file pointed to by fileStreamOutput.  
                    Using binaryWrite As New BinaryWriter(fileStreamOutput)

                        Dim MyClient As New WebClient()

                        ' Define a Stream object to download from source.  
                        Using myStream As System.IO.Stream = MyClient.OpenRead(url)

                            ' Use a BinaryReader to read   
                            ' from source stream.  
                            Dim reader As BinaryReader = New BinaryReader(myStream)

                            ' Read from source stream until the end of the stream is reached.  
                            While reader.PeekChar() <= -1

                                ' BinaryWriter has output stream to file   
                                ' that has been created above. Write out   
                                ' the byte we just read from the input   
                                ' stream.  
                                binaryWrite.Write(reader.ReadByte())

                            End While
                            ' Close Stream object when done.  
                            myStream.Close()

                            ' Close source stream reader object.  
                            reader.Close()
                        End Using

                    End Using
                    adownloaded = True
                    fileStreamOutput.Dispose()

                Catch eof As EndOfStreamException
                    ' Get EndOfStreamException when reading from   
                    ' stream and reach end of file  
                    adownloaded = True

                Catch ex As Exception
                    ' Get other exceptions during file download  
                    adownloaded = False

                End Try

                If adownloaded = True Then
                    ' If the zip file is missing after a reported download, the whole loop stops
                    ' and the remaining checked rows are skipped.
                    If Not File.Exists(zipout) Then
                        Exit For
                    End If

                    'Check path to install
                    pathinst = DefineInstallPath(onlinestat(i + 1), paths, ms8avail, ms5avail)

                    ' DefineInstallPath returns the text ERROR8 or ERROR5 when the required host
                    ' application is unavailable. The item is then skipped with a warning.
                    If pathinst = "ERROR8" Then
                        MessageBox.Show("Microstation v8 not available." + vbCrLf + "Installation aborted.", "Update Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    ElseIf pathinst = "ERROR5" Then
                        MessageBox.Show("Microstation SE not available." + vbCrLf + "Installation aborted.", "Update Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Else


                        'zip extraction
                        Dim processstartinfo1 As New ProcessStartInfo
                        Dim process1 As New Process
                        processstartinfo1.FileName = paths(9) & "7za.exe"
                        ' The 7za arguments are: x extracts with folder structure, -aoa overwrites
                        ' existing files without asking, and -o sets the output folder. The
                        ' trailing "." keeps the closing quote from being escaped by a backslash
                        ' at the end of the path.
                        processstartinfo1.Arguments = "x " & Chr(34) & zipout & Chr(34) & " -aoa -o" & Chr(34) & pathinst & "." & Chr(34)
                        processstartinfo1.CreateNoWindow = True
                        process1.StartInfo = processstartinfo1
                        process1.Start()
                        process1.WaitForExit()

                        ' Only path-0 entries, which are standalone programs, receive a Start menu
                        ' shortcut.
                        If onlinestat(i + 1).path = 0 Then
                            Call CreateShortCut(pathinst & onlinestat(i + 1).name & ".exe", False, onlinestat(i + 1).descr)
                        End If

                        'remove zip file
                        File.Delete(zipout)
                        'reload status
                        'check if the version are correctly updated
                        newver = onlinestat(i + 1).version
                        ' The version is read from the exe in the homepath program folder, even
                        ' for macro entries. When no version can be read, "Error" is returned and
                        ' the online version is recorded instead.
                        filever = GetFileInfo(paths(0) & offlinestat(i + 1).name & "\" & offlinestat(i + 1).name & ".exe")

                        If newver <> filever And filever <> "Error" Then
                            Dim w As String = filever
                            Dim i2, i1 As Integer
                            i2 = 0
                            Do
                                i1 = InStr(w, ".")
                                Dim newNum As String = ""
                                If i1 <> 0 Then
                                    newNum = Strings.Left(w, i1 - 1)
                                    w = Mid(w, i1 + 1)
                                Else
                                    newNum = w
                                End If
                                offlinestat(i + 1).version = If(i2 = 0, newNum, offlinestat(i + 1).version & "." & newNum)
                                i2 += 1
                            Loop Until i2 > 3 Or i1 = 0
                        Else
                            offlinestat(i + 1).version = onlinestat(i + 1).version
                        End If
                        ' The record's install location is copied from the online entry, so a
                        ' later removal looks in the right folder.
                        offlinestat(i + 1).installed = True
                        offlinestat(i + 1).path = onlinestat(i + 1).path
                    End If

                Else
                    MessageBox.Show("Unable to download: " & onlinestat(i + 1).name, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End If
        Next


    End Sub

    Private Sub BgDownload_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BgDownload.RunWorkerCompleted
        Dim i As Integer
        Dim newver, filever As String
        Dim h As Integer
        Dim templist(6) As String

        'reload status
        'check if the version are correctly updated
        For i = 0 To offlinecount - 1
            With offlinestat(i)
                ' Only path-0 programs whose folder exists are checked again, because macro files
                ' have no exe version to read.
                If .path = 0 Then
                    If IO.Directory.Exists(paths(0) & .name) Then
                        newver = .version
                        filever = GetFileInfo(paths(0) & offlinestat(i).name & "\" & offlinestat(i).name & ".exe")

                        If newver <> filever And filever <> "Error" Then
                            offlinestat(i).version = filever
                        End If
                    End If
                End If
            End With
        Next

        ' Saves the changes the worker made to offlinestat, then rebuilds the grid in the same way
        ' as Load.
        updatestatfile(onlinestat, offlinestat, onlineaval, statusfile, offlinecount, offlinecount)
        DGV.RowCount = 0
        DGV.Rows.Clear()

        For h = 1 To offlinecount - 1
            updatelist(onlinestat, offlinestat, onlineaval, h, templist)
            If onlineaval = True Then
                DGV.Rows.Add(templist)
            Else
                If offlinestat(h).installed = True Then DGV.Rows.Add(templist)
            End If
        Next

        ' Enables the controls again that BTupd_Click disabled.
        DGV.Enabled = True
        BTupd.Enabled = True
        Lstat.Text = "Update done!"


    End Sub

    Private Sub BToffline_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BToffline.Click
        Dim zipfile, utilityname As String
        Dim index As Integer
        Dim appexists As Boolean = False

        If OpenZip.ShowDialog = Windows.Forms.DialogResult.OK Then

            zipfile = OpenZip.FileName

            ' The utility name is the chosen file's name without its last four characters, so
            ' "Abc.zip" gives "Abc".
            utilityname = Strings.Left(OpenZip.SafeFileName, Len(OpenZip.SafeFileName) - 4)
            ' Exit For leaves index at the matching record, and the code below uses that index.
            For index = 0 To offlinecount
                If offlinestat(index).name = utilityname Then
                    appexists = True
                    Exit For
                Else
                    appexists = False
                End If
            Next
            ' Only zips whose name matches a known record are installed. Unknown names produce an
            ' error message and nothing is extracted.
            If appexists = True Then
                'zip extraction
                Dim pathinst As String
                Dim newvers As String
                ' Uses the record's stored path, so a local zip installs to the same place as an
                ' online update would.
                pathinst = DefineInstallPath(offlinestat(index), paths, ms8avail, ms5avail)

                If pathinst = "ERROR8" Then
                    MessageBox.Show("Microstation v8 not available." + vbCrLf + "Installation aborted.", "Update Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                ElseIf pathinst = "ERROR5" Then
                    MessageBox.Show("Microstation SE not available." + vbCrLf + "Installation aborted.", "Update Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Else

                    Dim processstartinfo1 As New ProcessStartInfo
                    Dim process1 As New Process
                    processstartinfo1.FileName = paths(9) & "7za.exe"
                    ' Uses the same 7za arguments as the background download path.
                    processstartinfo1.Arguments = "x " & Chr(34) & zipfile & Chr(34) & " -aoa -o" & Chr(34) & pathinst & "." & Chr(34)
                    processstartinfo1.CreateNoWindow = True
                    process1.StartInfo = processstartinfo1
                    process1.Start()
                    process1.WaitForExit()

                    If offlinestat(index).path = 0 Then
                        'PelreRo program
                        CreateShortCut(pathinst & offlinestat(index).name & ".exe", False, offlinestat(index).descr)
                    End If

                    'reload status
                    newvers = GetFileInfo(paths(0) & offlinestat(index).name & "\" & offlinestat(index).name & ".exe")
                    ' The recorded version is read from the exe after extraction, and the status
                    ' file is saved immediately. The grid itself is not rebuilt here.
                    offlinestat(index).installed = True
                    offlinestat(index).version = newvers
                    updatestatfile(onlinestat, offlinestat, onlineaval, statusfile, offlinecount, offlinecount)
                    MessageBox.Show("The selected utility are successfully updated.", "Update", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            Else
                MessageBox.Show("The selected ZIP are not recognised as a known utility.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If
    End Sub

End Class
