Imports System.Drawing
Imports System.Reflection
Imports UtilitiesManager

''' <summary>The Update Checker, opened from the tray menu as the program joins it, against the update server's stand-in.</summary>
<Collection("machine")>
Public Class UpdateCheckerTests
    ''' <summary>
    ''' The columns are id, name, version, installed (-1 yes, 0 no), a column that is 1 only for the
    ''' V8 macro, another flag, and the title. Here Calc and Mac8 are installed and Notes is not.
    ''' </summary>
    Private Shared ReadOnly Installed() As String = {
        "1000,UtilitiesManager,1.0.0,-1,0,0,Utilities Manager",
        "2001,Calc,1.0,-1,0,0,Calculator Tool",
        "2002,Notes,1.0,0,0,0,Notes Tool",
        "6001,Mac8,1.0,-1,1,0,V8 Macro"}

    ''' <summary>Starts the program and opens its Update Checker; the checker and the dialogs it opens get these answers.</summary>
    Private Shared Function OpenUpdateChecker(checker As Action(Of frmUpdChk), ParamArray dialogs() As Action(Of Form)) As frmHide
        ' Ui.Run hands the first answer to the checker, itself a modal form, and the rest to the
        ' dialogs it opens, in order; so in these tests Ui.Dialogs(0) is the checker and
        ' Dialogs(1) the first dialog it opens.
        Dim hide As frmHide = Nothing
        Ui.Run(Sub()
                   hide = TrayTests.Start()
                   Ui.Click(hide.ContextMenuStrip1, "upd")
               End Sub, {New Action(Of Form)(Sub(f) checker(f))}.Concat(dialogs).ToArray())
        ' Returned only after Ui.Run ends, when the checker has closed, so callers can inspect the
        ' menu that its OK rebuilt.
        Return hide
    End Function

    ''' <summary>The grid's rows as the user reads them: title, installed and available version.</summary>
    Private Shared Function Rows(checker As frmUpdChk) As String()
        ' Cells 2, 3 and 4 hold the title, the installed version and the available version; cell 0
        ' is the tick box that Tick clicks.
        Return checker.DGV.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(2).Value) & "|" & CStr(r.Cells(3).Value) & "|" & CStr(r.Cells(4).Value)).ToArray()
    End Function

    ''' <summary>Ticks the rows of these titles as the user does: a click on the box, then on another cell, which commits it.</summary>
    Private Shared Sub Tick(checker As frmUpdChk, ParamArray titles() As String)
        For Each row As DataGridViewRow In checker.DGV.Rows
            If titles.Contains(CStr(row.Cells(2).Value)) Then
                ' Making the box the current cell and then raising its content click reproduces a
                ' user's click on it.
                checker.DGV.CurrentCell = row.Cells(0)
                GetType(DataGridViewCell).GetMethod("OnContentClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(row.Cells(0), {New DataGridViewCellEventArgs(0, row.Index)})
            End If
        Next
        ' Moving to row 0's title cell commits the pending ticks; this needs at least one row.
        checker.DGV.CurrentCell = checker.DGV.Rows(0).Cells(2)
    End Sub

    <Fact>
    Sub OpeningRefreshesVersionsFromTheProgramsAndOkRebuildsTheMenu()
        Machine.Fresh()
        Machine.Status(Installed)
        Machine.Install("Calc")
        Dim checker As frmUpdChk = Nothing
        Dim hide As frmHide = OpenUpdateChecker(Sub(u)
                                                    checker = u
                                                    ' Opening reads each installed exe's version.
                                                    ' Install copied this assembly, whose version is
                                                    ' 2.5.0, so Calc's 1.0 becomes 2.5.0 in status.csv.
                                                    Assert.Equal("2001,Calc,2.5.0,-1,0,0,Calculator Tool", Machine.StatusNow()(1))
                                                    ' The grid lists only installed utilities, without
                                                    ' the manager; with no online check yet, each
                                                    ' available version reads Not Available.
                                                    Assert.Equal({"Calculator Tool|2.5.0|Not Available", "V8 Macro|1.0|Not Available"}, Rows(u))
                                                    ' Marks Notes installed behind the checker's back,
                                                    ' since only its line contains ",0,0,0,". OK then
                                                    ' rebuilds the tray menu from status.csv, so Notes
                                                    ' joins Calc.
                                                    Machine.Status(Installed.Select(Function(l) l.Replace(",0,0,0,", ",-1,0,0,")).ToArray())
                                                    u.BTOK.PerformClick()
                                                End Sub)
        Assert.Equal(DialogResult.OK, checker.DialogResult)
        Assert.False(checker.Visible)
        Assert.Equal({"Calc", "Notes", "sep1", "set", "upd", "exit"}, TrayTests.MenuNames(hide))
    End Sub

    <Fact>
    Sub CheckOnlineMergesTheServerListColoursItAndRunsTheManagersNewSetup()
        Machine.Fresh()
        ' Mac8's sixth column is -1 here. The server offers manager 2.0.0 against the local 1.0.0,
        ' Notes 1.1 and Mac8 1.1, while Calc stays at 1.0.
        Machine.Status(Installed(0), Installed(1), Installed(2), "6001,Mac8,1.0,-1,1,-1,V8 Macro")
        Machine.ServeStatus("1000,UtilitiesManager,2.0.0,0,0,0,Utilities Manager",
                            "2001,Calc,1.0,0,0,0,Calculator Tool",
                            "2002,Notes,1.1,0,0,0,Notes Tool",
                            "6001,Mac8,1.1,0,1,-1,V8 Macro")
        ' The setup that is offered for download is this assembly, so running it leaves a .ran
        ' file beside its copy in the data folder; any earlier .ran is deleted first.
        Dim served As String = Machine.ServeDownload("PelreRo_UtilitiesManager_setup_2.0.0.exe", Utility.Self)
        Dim setup As String = Machine.Data & "/PelreRo_UtilitiesManager_setup_2.0.0.exe"
        File.Delete(setup & ".ran")
        OpenUpdateChecker(Sub(u)
                              u.BTcheck.PerformClick()
                              ' The merge takes each server version but keeps the local installed
                              ' column, so Mac8's status line says 1.1 while its row still shows
                              ' 1.0 installed.
                              Assert.Equal({"1000,UtilitiesManager,2.0.0,-1,0,0,Utilities Manager",
                                            "2001,Calc,1.0,-1,0,0,Calculator Tool",
                                            "2002,Notes,1.1,0,0,0,Notes Tool",
                                            "6001,Mac8,1.1,-1,1,-1,V8 Macro"}, Machine.StatusNow())
                              Assert.Equal({"Calculator Tool|1.0|1.0", "Notes Tool|Not Installed|1.1", "V8 Macro|1.0|1.1"}, Rows(u))
                              Dim unused As Object = u.DGV.Rows(0).Cells(2).FormattedValue ' formatting a cell raises CellFormatting, which colours the rows
                              ' Per row: Calc, current at 1.0, is green; Notes, not installed, is
                              ' yellow; Mac8, 1.0 against 1.1, is grey.
                              Assert.Equal({Color.FromArgb(128, 255, 128), Color.FromArgb(255, 255, 128), Color.FromArgb(190, 190, 190)},
                                           u.DGV.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.DefaultCellStyle.BackColor))
                              ' With a newer manager on offer, the label reads Updating... and the
                              ' update button stays on; the offer dialog is answered Yes.
                              Assert.Equal("Updating...", u.Lstat.Text)
                              Assert.True(u.BTupd.Enabled)
                              u.BTOK.PerformClick()
                          End Sub, Sub(offer) Ui.Click(offer, "Yes"))
        ' Dialogs(1) is the offer. The saved setup must match the served file byte for byte and
        ' must have run.
        Assert.StartsWith("Update: A new version of Utilities Manager", Ui.Dialogs(1))
        Assert.Equal(File.ReadAllBytes(served), File.ReadAllBytes(setup))
        Assert.True(File.Exists(setup & ".ran"))
    End Sub

    <Fact>
    Sub CheckOnlineWithTheServerDownListsTheInstalledOnes()
        Machine.Fresh()
        Machine.Status(Installed)
        ' The check now finds no server; Fresh restarts it for the next test.
        Machine.StopServer()
        OpenUpdateChecker(Sub(u)
                              u.BTcheck.PerformClick()
                              ' A failed check leaves status.csv untouched, shows the installed
                              ' rows with nothing available, turns the update button off and opens
                              ' one error box, answered OK.
                              Assert.Equal("Search ERROR!", u.Lstat.Text)
                              Assert.Equal({"Calculator Tool|1.0|Not Available", "V8 Macro|1.0|Not Available"}, Rows(u))
                              Assert.False(u.BTupd.Enabled)
                              Assert.Equal(Installed, Machine.StatusNow())
                              u.BTOK.PerformClick()
                          End Sub, Sub(box) Ui.Click(box, "OK"))
        Assert.Equal("Error: Unable to download content", Ui.Dialogs(1))
    End Sub

    Private Shared Sub ServeNotesAndMac8()
        ' Notes and Mac8 are listed at version 0 and not installed, and the server offers 2.4 and
        ' 1.1. Each zip is served under the utility's name: a .exe entry makes a program, a .mvba
        ' entry a macro.
        Machine.Status(Installed(0), Installed(1), "2002,Notes,0,0,0,0,Notes Tool", "6001,Mac8,0,0,1,0,V8 Macro")
        Machine.ServeStatus(Installed(0), Installed(1), "2002,Notes,2.4,0,0,0,Notes Tool", "6001,Mac8,1.1,0,1,0,V8 Macro")
        Machine.ServeDownload("Notes.zip", Machine.Zip("Notes", "Notes.exe"))
        Machine.ServeDownload("Mac8.zip", Machine.Zip("Mac8", "Mac8.mvba"))
    End Sub

    <Fact>
    Sub UpdateSelectedInstallsAProgramAndAMacro()
        Machine.Fresh()
        ServeNotesAndMac8()
        OpenUpdateChecker(Sub(u)
                              For round As Integer = 1 To 2 ' the second finds no connection still held by the first
                                  u.BTcheck.PerformClick()
                                  Tick(u, "Notes Tool", "V8 Macro")
                                  u.BTupd.PerformClick()
                                  ' Despite this second click, the run must end with Update done!
                                  ' and with the button enabled again.
                                  u.BTupd.PerformClick() ' a second click while the first works
                                  Ui.WaitFor(Function() u.Lstat.Text = "Update done!")
                                  Assert.True(u.BTupd.Enabled)
                              Next
                              Assert.True(File.Exists(Machine.Data & "/Notes/Notes.exe"))
                              ' The shortcut's first line, its target, joins the data folder to
                              ' the rest of the path with backslashes.
                              Assert.Equal("/usr/share\PelreRo Software\Notes\Notes.exe", File.ReadAllLines(Machine.StartMenu & "/Notes Tool.lnk")(0))
                              Assert.Equal("macro", File.ReadAllText(Machine.Workspace & "/System/Macros/Mac8.mvba"))
                              ' No downloaded zip is left in the data folder.
                              Assert.Empty(Directory.GetFiles(Machine.Data, "*.zip"))
                              ' Status takes the server versions and marks both as installed. The
                              ' grid reads the installed column from the exe, though, so Notes
                              ' shows 2.5.0 against 2.4.
                              Assert.Equal({"2002,Notes,2.4,-1,0,0,Notes Tool", "6001,Mac8,1.1,-1,1,0,V8 Macro"}, Machine.StatusNow().Skip(2))
                              Assert.Equal({"Calculator Tool|1.0|1.0", "Notes Tool|2.5.0|2.4", "V8 Macro|1.1|1.1"}, Rows(u))
                              u.BTOK.PerformClick()
                          End Sub)
    End Sub

    <Fact>
    Sub UpdateSelectedMacroWithoutMicroStationInstallsNothing()
        Machine.Fresh(microstation:=False)
        ServeNotesAndMac8()
        OpenUpdateChecker(Sub(u)
                              u.BTcheck.PerformClick()
                              Tick(u, "V8 Macro")
                              u.BTupd.PerformClick()
                              Ui.WaitFor(Function() u.Lstat.Text = "Update done!")
                              ' Without MicroStation nothing lands in the workspace, and Mac8
                              ' stays uninstalled while taking the server's 1.1. The error box is
                              ' answered OK.
                              Assert.Empty(Directory.GetFiles(Machine.Workspace, "*", SearchOption.AllDirectories))
                              Assert.Equal("6001,Mac8,1.1,0,1,0,V8 Macro", Machine.StatusNow()(3))
                              u.BTOK.PerformClick()
                          End Sub, Sub(box) Ui.Click(box, "OK"))
        Assert.Equal("Update Error: Microstation v8 not available." & vbCrLf & "Installation aborted.", Ui.Dialogs(1))
    End Sub

    <Fact>
    Sub RemoveSelectedDeletesFilesAndShortcutAndMarksThemNotInstalled()
        Machine.Fresh()
        Machine.Status(Installed)
        Machine.Install("Calc")
        ' An empty shortcut and a macro file give Remove something to delete.
        File.WriteAllText(Machine.StartMenu & "/Calculator Tool.lnk", "")
        File.WriteAllText(Machine.Workspace & "/System/Macros/Mac8.mvba", "macro")
        OpenUpdateChecker(Sub(u)
                              Tick(u, "Calculator Tool", "V8 Macro")
                              u.BTremove.PerformClick()
                              Assert.False(Directory.Exists(Machine.Data & "/Calc"))
                              Assert.False(File.Exists(Machine.StartMenu & "/Calculator Tool.lnk"))
                              Assert.False(File.Exists(Machine.Workspace & "/System/Macros/Mac8.mvba"))
                              ' Calc keeps the 2.5.0 read from its exe when the checker opened,
                              ' and both ticked lines turn to 0. With nothing installed left, the
                              ' grid is empty.
                              Assert.Equal({Installed(0), "2001,Calc,2.5.0,0,0,0,Calculator Tool", Installed(2), "6001,Mac8,1.0,0,1,0,V8 Macro"}, Machine.StatusNow())
                              Assert.Empty(Rows(u))
                              u.BTOK.PerformClick()
                          End Sub)
    End Sub

    <Fact>
    Sub UpdateFromFileInstallsAKnownZipAndTheMenuListsIt()
        Machine.Fresh()
        Machine.Status(Installed)
        Dim zip As String = Machine.Zip("Notes", "Notes.exe")
        Dim hide As frmHide = OpenUpdateChecker(Sub(u)
                                                    ' The file dialog is answered with the zip's path,
                                                    ' then the result box with OK. Notes.zip, holding
                                                    ' Notes.exe, is recognised as Notes.
                                                    u.BToffline.PerformClick()
                                                    u.BTOK.PerformClick()
                                                End Sub, Sub(dialog) Ui.Choose(dialog, zip), Sub(box) Ui.Click(box, "OK"))
        Assert.Equal("Update: The selected utility are successfully updated.", Ui.Dialogs(2))
        Assert.True(File.Exists(Machine.Data & "/Notes/Notes.exe"))
        Assert.True(File.Exists(Machine.StartMenu & "/Notes Tool.lnk"))
        ' The version comes from the installed exe, 2.5.0, and OK rebuilds the menu, so Notes
        ' joins Calc.
        Assert.Equal("2002,Notes,2.5.0,-1,0,0,Notes Tool", Machine.StatusNow()(2))
        Assert.Equal({"Calc", "Notes", "sep1", "set", "upd", "exit"}, TrayTests.MenuNames(hide))
    End Sub

    <Fact>
    Sub UpdateFromFileRefusesAnUnknownZipAndAMacroWithoutMicroStation()
        Machine.Fresh(microstation:=False)
        Machine.Status(Installed)
        ' Other matches no status line, and Mac8 is a macro on a machine without MicroStation.
        ' Each BToffline click opens a file dialog and then an error box, so the two errors are
        ' Dialogs(2) and Dialogs(4).
        Dim zip As String = Machine.Zip("Other", "Other.exe")
        Dim macro As String = Machine.Zip("Mac8", "Mac8.mvba")
        OpenUpdateChecker(Sub(u)
                              u.BToffline.PerformClick()
                              u.BToffline.PerformClick()
                              u.BTOK.PerformClick()
                          End Sub, Sub(dialog) Ui.Choose(dialog, zip), Sub(box) Ui.Click(box, "OK"),
                          Sub(dialog) Ui.Choose(dialog, macro), Sub(box) Ui.Click(box, "OK"))
        Assert.Equal("Error: The selected ZIP are not recognised as a known utility.", Ui.Dialogs(2))
        Assert.Equal("Update Error: Microstation v8 not available." & vbCrLf & "Installation aborted.", Ui.Dialogs(4))
        ' Neither refusal leaves a folder in the data folder or changes status.csv.
        Assert.Empty(Directory.GetDirectories(Machine.Data))
        Assert.Equal(Installed, Machine.StatusNow())
    End Sub
End Class
