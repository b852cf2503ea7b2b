Imports Microsoft.Win32

Public Class frmHide
    
    ''' <summary>
    ''' Base folder under the common application data folder; the status file, the settings file and
    ''' every launched utility's folder are built from it.
    ''' </summary>
    Public homepath As String = ""
    Public programfiles As String = ""
    Public commappdata As String = ""
    ''' <summary>
    ''' Workspace path read from the registry, kept only if ms8avail is True; if several matching
    ''' subkeys exist, the last one enumerated wins.
    ''' </summary>
    Public workspaces8 As String = ""
    Public ms8avail As Boolean = False
    Public ms5avail As Boolean = False
    Public statusfile As String = ""
    Public settingfile As String = ""
    Public zipapp As String = ""
    Public autorun As Boolean = True
    Public autoupdate As Boolean = False
    Public linkmain As String = "http://updates.example/devtools/update/JakSGutilities.exe"
    Public linkstat As String = "http://updates.example/devtools/update/status.csv"
    Public downstat As Boolean = False
    ''' <summary>
    ''' Starts as a one-element array; loadappmenu hands it to readoffstat and uses the count that
    ''' call returns as the loop bound, so only the first offlinecount entries are meaningful.
    ''' </summary>
    Public offlinestat(0) As appver
    Public offlinecount As Integer = 0

    Private Sub frmHide_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load


        Me.Icon = My.Resources.MoonStar1
        ' The form is shrunk and hidden so that only the notify icon and its context menu are
        ' visible to the user.
        Me.Height = 1
        Me.Width = 1
        Me.NotifyIcon1.Icon = My.Resources.MoonStar1
        Me.Hide()


        If (Environment.Is64BitOperatingSystem) Then
            programfiles = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86)
            ' On a 64-bit system the Wow6432Node path reads the 32-bit registry view, matching the
            ' x86 Program Files folder chosen above.
            Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Wow6432Node\\Bentley\\Microstation")
            If key IsNot Nothing Then

                ms8avail = True
                For Each subkeyname In key.GetSubKeyNames()

                    ' Only subkeys whose names begin with a brace supply a WorkspacePath; other
                    ' subkeys are ignored here.
                    If subkeyname.StartsWith("{") Then
                        Dim mskey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Wow6432Node\\Bentley\\Microstation\\" & subkeyname)
                        workspaces8 = mskey.GetValue("WorkspacePath")
                        mskey.Dispose()
                    End If

                Next

            Else
                ms8avail = False
            End If
            If key IsNot Nothing Then key.Dispose()
            Dim key2 As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Wow6432Node\\Bentley\\Microstation")
            If key2 IsNot Nothing Then
                For Each subkeyname In key2.GetSubKeyNames()

                    ' ms5avail becomes True if any subkey name begins with "05"; with no such
                    ' subkey it keeps its default False.
                    If subkeyname.StartsWith("05") Then
                        ms5avail = True
                    End If

                Next

            Else
                ms5avail = False
            End If
            If key2 IsNot Nothing Then key2.Dispose()


        Else

            programfiles = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
            Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Bentley\\Microstation")
            If key IsNot Nothing Then

                ms8avail = True
                For Each subkeyname In key.GetSubKeyNames()

                    If subkeyname.StartsWith("{") Then
                        Dim mskey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Bentley\\Microstation\\" & subkeyname)
                        workspaces8 = mskey.GetValue("WorkspacePath")
                        mskey.Dispose()
                    End If

                Next

            Else
                ms8avail = False
            End If
            If key IsNot Nothing Then key.Dispose()
            Dim key2 As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Bentley\\Microstation")
            If key2 IsNot Nothing Then
                For Each subkeyname In key2.GetSubKeyNames()

                    If subkeyname.StartsWith("05") Then
                        ms5avail = True
                    End If

                Next

            Else
                ms5avail = False
            End If
            If key2 IsNot Nothing Then key2.Dispose()

        End If

        commappdata = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
        homepath = commappdata & "\PelreRo Software"
        statusfile = homepath & "\status.csv"
        settingfile = homepath & "\settings.ini"
        zipapp = programfiles & "\PelreRo Software\Utilities Manager\7za.exe"


        ' The settings file holds one value per line, in order: autorun, autoupdate, ms8avail,
        ' ms5avail, workspace path. Only the first two lines are read back, each converted from
        ' its "True"/"False" text to Boolean.
        If (System.IO.File.Exists(settingfile)) Then

            Using sr As New IO.StreamReader(settingfile)
                autorun = sr.ReadLine()
                autoupdate = sr.ReadLine()
            End Using

        Else

            ' With no settings file, the defaults above are written out; the workspace line is
            ' added only when a workspace was detected.
            Using sw As New IO.StreamWriter(settingfile, False)
                sw.WriteLine(autorun)
                sw.WriteLine(autoupdate)
                sw.WriteLine(ms8avail)
                sw.WriteLine(ms5avail)
                If (ms8avail) Then
                    sw.WriteLine(workspaces8)
                End If
            End Using
        End If


        If autoupdate Then
            ' 60000 ms is one minute; updtimer_Tick switches the timer off, so the online check
            ' runs once per start.
            updtimer.Interval = 60000
            updtimer.Enabled = True
        End If

        If (System.IO.File.Exists(statusfile)) Then
            ' loadappmenu clears the whole strip, so it must run before the fixed items below are
            ' added; otherwise they would be wiped, and this order keeps them at the bottom of the
            ' menu.
            loadappmenu()
        End If


        'create the contextmenu of the notifyicon and populate it
        Dim item1 As New ToolStripSeparator
        Dim item2 As New ToolStripMenuItem
        Dim item3 As New ToolStripMenuItem
        Dim item4 As New ToolStripMenuItem
        item1.Name = "sep1"
        item2.Name = "set"
        item2.Text = "Settings..."
        item4.Name = "upd"
        item4.Text = "Check for Updates..."
        item3.Name = "exit"
        item3.Text = "Exit"

        ContextMenuStrip1.Items.Add(item1)
        ContextMenuStrip1.Items.Add(item2)
        ContextMenuStrip1.Items.Add(item4)
        ContextMenuStrip1.Items.Add(item3)

    End Sub

    Private Sub ContextMenuStrip1_ItemClicked(sender As Object, e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles ContextMenuStrip1.ItemClicked

        Dim startinfo As ProcessStartInfo = New ProcessStartInfo
        Dim utilityprocess As Process = New Process
        Dim clicked As String = e.ClickedItem.Name

        Select Case clicked
            Case "sep1"
                'nothing on purpose
            Case "set"

                ' The current values are copied into the dialog, and read back only on OK, so
                ' Cancel leaves settings unchanged.
                frmSetting.autorun = autorun
                frmSetting.autoupdate = autoupdate

                If (frmSetting.ShowDialog = Windows.Forms.DialogResult.OK) Then

                    autorun = frmSetting.autorun
                    autoupdate = frmSetting.autoupdate

                    'write settings
                    Using sw As New IO.StreamWriter(settingfile, False)
                        sw.WriteLine(autorun)
                        sw.WriteLine(autoupdate)
                        sw.WriteLine(ms8avail)
                        sw.WriteLine(ms5avail)
                        sw.WriteLine(workspaces8)
                    End Using


                    If autorun Then
                        'write shortcut
                        CreateShortCut(programfiles & "\PelreRo Software\Utilities Manager\UtilitiesManager.exe", True, "PelreRo Utilities Manager")

                    Else
                        'remove shortcut
                        Dim startupshortcut As String = Environment.GetFolderPath(Environment.SpecialFolder.Startup) & "\PelreRo Utilities Manager.lnk"
                        If System.IO.File.Exists(startupshortcut) Then
                            System.IO.File.Delete(startupshortcut)
                        End If
                    End If

                End If

            Case "upd"

                ' The update dialog receives copies of all paths, links and the offline status,
                ' and can change the status file on disk.
                frmUpdChk.homepath = homepath
                frmUpdChk.workspaces8 = workspaces8
                frmUpdChk.ms5avail = ms5avail
                frmUpdChk.ms8avail = ms8avail
                frmUpdChk.statusfile = statusfile
                frmUpdChk.settingfile = settingfile
                frmUpdChk.zipapp = zipapp
                frmUpdChk.linkmain = linkmain
                frmUpdChk.linkstat = linkstat

                frmUpdChk.offlinecount = offlinecount
                frmUpdChk.programfiles = programfiles
                frmUpdChk.offlinestat = offlinestat

                If (frmUpdChk.ShowDialog = Windows.Forms.DialogResult.OK) Then
                    ' A confirmed update reloads the utility list from the status file, which
                    ' empties the strip, hence the fixed items are rebuilt and re-added
                    ' afterwards.
                    If (System.IO.File.Exists(statusfile)) Then
                        loadappmenu()
                    End If


                    Dim item1 As New ToolStripSeparator

                    Dim item2 As New ToolStripMenuItem
                    Dim item3 As New ToolStripMenuItem
                    Dim item4 As New ToolStripMenuItem
                    item1.Name = "sep1"
                    item2.Name = "set"
                    item2.Text = "Settings..."
                    item4.Name = "upd"
                    item4.Text = "Check for Updates..."
                    item3.Name = "exit"
                    item3.Text = "Exit"

                    ContextMenuStrip1.Items.Add(item1)

                    ContextMenuStrip1.Items.Add(item2)
                    ContextMenuStrip1.Items.Add(item4)
                    ContextMenuStrip1.Items.Add(item3)
                End If

            Case "exit"
                NotifyIcon1.Dispose() ' Mono's NotifyIcon ignores its container: else its finalizer hangs the exit
                Me.Close()

            Case Else
                ' Any other item is a utility whose Name doubles as folder and executable name: a
                ' Name of "tool" runs homepath\tool\tool.exe with homepath\tool as the working
                ' folder.
                startinfo.FileName = homepath & "\" & e.ClickedItem.Name & "\" & e.ClickedItem.Name & ".exe"
                startinfo.WorkingDirectory = homepath & "\" & e.ClickedItem.Name
                startinfo.UseShellExecute = True
                utilityprocess.StartInfo = startinfo
                utilityprocess.Start()
        End Select
    End Sub


    Sub loadappmenu()
        offlinecount = 0
        ' Every item is removed here, including Settings, Check for Updates and Exit; callers must
        ' add those back afterwards.
        ContextMenuStrip1.Items.Clear()
        offlinecount = readoffstat(offlinestat, statusfile)

        ' The loop starts at 1, so entry 0 never gets a menu item; only entries marked installed
        ' and with path equal to 0 are listed, using name as the item Name and descr as its text.
        For i As Integer = 1 To (offlinecount - 1)
            If offlinestat(i).installed Then
                If (offlinestat(i).path = 0) Then
                    Dim currentapp As ToolStripMenuItem = New ToolStripMenuItem
                    currentapp.Name = offlinestat(i).name
                    currentapp.Text = offlinestat(i).descr
                    ContextMenuStrip1.Items.Add(currentapp)
                End If
            End If
        Next
    End Sub

    Private Sub updtimer_Tick(sender As System.Object, e As System.EventArgs) Handles updtimer.Tick
        updtimer.Enabled = False
        ' readonstat fills this array from linkstat and returns the entry count; onlineavail
        ' receives its availability flag but is not tested here.
        Dim onlinestat(0) As appver
        Dim onlineavail As Boolean
        Dim onlinecount As Integer = readonstat(onlinestat, linkstat, onlineavail)
        ' Online and offline entries are paired by index, so both lists must keep the same order;
        ' only the first min(onlinecount, offlinecount) pairs are compared, e.g. 5 online and 3
        ' offline compare indexes 0 to 2.
        For i As Integer = 0 To Math.Min(onlinecount, offlinecount) - 1
            ' Entry 0 is compared whether or not it is marked installed; any other entry counts
            ' only if installed. The first differing version shows a single balloon for 10000 ms
            ' and stops the scan.
            If onlinestat(i).version <> offlinestat(i).version And (i = 0 Or offlinestat(i).installed) Then
                NotifyIcon1.BalloonTipText = "New versions are available: use Check for Updates..."
                NotifyIcon1.ShowBalloonTip(10000)
                Exit For
            End If
        Next
    End Sub
End Class
