Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading

''' <summary>
''' Runs test bodies on one Windows Forms thread and answers the dialogs that open meanwhile, as a user would.
''' </summary>
Friend Module Ui
    Private host As Control
    Private answers As New Queue(Of Action(Of Form))
    Private handled As New HashSet(Of Form)
    Private failure As Exception
    ''' <summary>Title and text of every dialog answered, in order.</summary>
    Friend Dialogs As New List(Of String)

    Private Sub Start()
        Dim ready As New ManualResetEvent(False)
        Dim t As New Thread(Sub()
                                host = New Control()
                                host.CreateControl()
                                Dim timer As New Windows.Forms.Timer With {.Interval = 100, .Enabled = True}
                                AddHandler timer.Tick, AddressOf LookForDialogs
                                ready.Set()
                                Application.Run()
                            End Sub)
        t.IsBackground = True
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        ready.WaitOne()
    End Sub

    ''' <summary>Runs body on the forms thread; each dialog that opens gets the next answer.</summary>
    Sub Run(body As Action, ParamArray dialogAnswers() As Action(Of Form))
        If host Is Nothing Then Start()
        answers = New Queue(Of Action(Of Form))(dialogAnswers)
        Dialogs.Clear()
        failure = Nothing
        host.Invoke(Sub()
                        ' each test starts the program's forms anew
                        UtilitiesManager.My.MyProject.Forms.frmHide = Nothing
                        UtilitiesManager.My.MyProject.Forms.frmUpdChk = Nothing
                        UtilitiesManager.My.MyProject.Forms.frmSetting = Nothing
                        Guard(body)
                    End Sub)
        If failure IsNot Nothing Then ExceptionDispatchInfo.Capture(failure).Throw()
        Assert.Empty(answers)
    End Sub

    Private Sub Guard(body As Action)
        Try
            body()
        Catch ex As Exception
            If failure Is Nothing Then failure = ex
        End Try
    End Sub

    Private Sub LookForDialogs(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If f.Modal AndAlso f.Visible AndAlso handled.Add(f) Then
                Dim text As String = f.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)?.GetValue(f)
                Dialogs.Add(f.Text & ": " & text)
                Dim answer As Action(Of Form) = If(answers.Count > 0, answers.Dequeue(), Sub(d) d.Close())
                ' posted, so that the dialogs this answer opens are found too
                f.BeginInvoke(New Action(Sub()
                                             Guard(Sub() answer(f))
                                             handled.Remove(f) ' answered: shown again, it is a new dialog
                                             If failure IsNot Nothing Then f.Close() ' so that the test ends
                                         End Sub))
            End If
        Next
    End Sub

    ''' <summary>Clicks the button of a dialog (such as a message box) that shows this text.</summary>
    Sub Click(dialog As Form, text As String)
        Dim button As Button = Controls(dialog).OfType(Of Button).FirstOrDefault(Function(b) b.Text.Replace("&", "") = text)
        Assert.True(button IsNot Nothing, "no " & text & " in " & String.Join(" / ", Dialogs))
        button.PerformClick()
    End Sub

    ''' <summary>Answers a file dialog with this file, as a user types it and presses Open.</summary>
    Sub Choose(dialog As Form, file As String)
        Controls(dialog).OfType(Of ComboBox).First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = file
        Click(dialog, "Open")
    End Sub

    ''' <summary>Clicks a menu item as the user does: the menu raises ItemClicked (PerformClick doesn't under Mono).</summary>
    Sub Click(menu As ToolStrip, name As String)
        GetType(ToolStrip).GetMethod("OnItemClicked", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(menu, {New ToolStripItemClickedEventArgs(menu.Items(name))})
    End Sub

    Private Function Controls(parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(Controls(c)))
    End Function

    ''' <summary>Lets the forms thread work until the condition holds (a generous limit for a noisy machine).</summary>
    Sub WaitFor(condition As Func(Of Boolean))
        Dim limit As Date = Now.AddSeconds(90)
        Do Until condition()
            Assert.True(Now < limit, "timed out; dialogs: " & String.Join(" / ", Dialogs))
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
    End Sub
End Module
