Imports UtilitiesManager

''' <summary>Start, the tray menu and Exit, through frmHide as the program creates it.</summary>
<Collection("machine")>
Public Class TrayTests

    ''' <summary>Starts the program's main form, as My.Application does.</summary>
    Friend Shared Function Start() As frmHide
        ' Reads My.Forms' default instance, which is built anew on first access after Ui.Run or a
        ' test sets it to Nothing.
        Dim hide As frmHide = Global.UtilitiesManager.My.MyProject.Forms.frmHide
        hide.Show()
        Return hide
    End Function

    Friend Shared Function MenuNames(hide As frmHide) As String()
        ' The item names in menu order; the utility items come before sep1.
        Return hide.ContextMenuStrip1.Items.Cast(Of ToolStripItem).Select(Function(i) i.Name).ToArray()
    End Function

    <Fact>
    Sub FirstStartWritesSettingsAndTheNextReadsThem()
        Machine.Fresh()
        Ui.Run(Sub()
                   Dim hide As frmHide = Start()
                   ' Fresh deleted the data folder, so this first start writes defaults: autostart
                   ' on, automatic check off, the two MicroStation lines and the workspace. With
                   ' no status.csv the menu holds only its fixed items.
                   Assert.Equal({"True", "False", "True", "True", Machine.Workspace}, File.ReadAllLines(Machine.Data & "/settings.ini"))
                   Assert.True(hide.NotifyIcon1.Visible)
                   Assert.NotNull(hide.NotifyIcon1.Icon)
                   Assert.Equal({"sep1", "set", "upd", "exit"}, MenuNames(hide))

                   File.WriteAllLines(Machine.Data & "/settings.ini", {"False", "True", "True", "True", Machine.Workspace})
                   ' Clearing the default instance makes Start build a new form, which reads the
                   ' settings just written instead of writing defaults.
                   Global.UtilitiesManager.My.MyProject.Forms.frmHide = Nothing
                   hide = Start()
                   Assert.False(hide.autorun)
                   Assert.True(hide.autoupdate)
                   Assert.True(hide.updtimer.Enabled)
               End Sub)
    End Sub

    <Fact>
    Sub StartWithoutMicroStationFindsNeitherVersion()
        Machine.Fresh(microstation:=False)
        Ui.Run(Sub()
                   Dim hide As frmHide = Start()
                   Assert.False(hide.ms8avail)
                   Assert.False(hide.ms5avail)
                   ' Without MicroStation's keys the third and fourth lines are False, and no
                   ' workspace line is written.
                   Assert.Equal({"True", "False", "False", "False"}, File.ReadAllLines(Machine.Data & "/settings.ini"))
               End Sub)
    End Sub

    <Fact>
    Sub MenuListsInstalledProgramsAndStartsThem()
        Machine.Fresh()
        ' Only Calc and Draw reach the menu: Notes has 0 in the installed column, Mac8 has 1 in
        ' the column after it, and the manager's own line is left out. Draw has no exe, yet it is
        ' listed, so the menu follows status.csv.
        Machine.Status("1000,UtilitiesManager,1.0.0,-1,0,0,Utilities Manager",
                       "2001,Calc,1.0,-1,0,0,Calculator Tool",
                       "2002,Notes,1.0,0,0,0,Notes Tool",
                       "6001,Mac8,1.0,-1,1,0,V8 Macro",
                       "2003,Draw,1.0,-1,0,0,Draw Tool")
        Dim exe As String = Machine.Install("Calc")
        Ui.Run(Sub()
                   Dim hide As frmHide = Start()
                   Assert.Equal({"Calc", "Draw", "sep1", "set", "upd", "exit"}, MenuNames(hide))
                   ' Items are keyed by the name column and show the title column.
                   Assert.Equal("Calculator Tool", hide.ContextMenuStrip1.Items("Calc").Text)
                   Ui.Click(hide.ContextMenuStrip1, "Calc")
                   ' The exe runs as a separate process, so the test pumps the forms thread until
                   ' its .ran file appears; the file's content shows that the exe's own folder was
                   ' its working folder.
                   Ui.WaitFor(Function() File.Exists(exe & ".ran"))
                   Assert.Equal(Machine.Data & "/Calc", File.ReadAllText(exe & ".ran"))
               End Sub)
    End Sub

    <Fact>
    Sub ExitClosesTheProgram()
        Machine.Fresh()
        Ui.Run(Sub()
                   Dim hide As frmHide = Start()
                   Dim trayIconGone As Boolean
                   ' The handler records that Exit disposed the tray icon as well as the form.
                   AddHandler hide.NotifyIcon1.Disposed, Sub() trayIconGone = True
                   Ui.Click(hide.ContextMenuStrip1, "exit")
                   Assert.True(hide.IsDisposed)
                   Assert.True(trayIconGone)
               End Sub)
    End Sub
End Class
