Imports AutoCAD = Autodesk.AutoCAD.ApplicationServices
Imports DWGSeparate.DWGSeparate

' The tests share the host's one active document and the forms' message loop.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class HostTests

    ' Runs action while a timer answers each message box with Cancel, and counts them. A dialog that
    ' is given has its 确定 clicked once, then is closed.
    Private Function Answering(ByVal action As Action, Optional ByVal dialog As BRAVETIX_FrmNoAds = Nothing) As Integer
        ' Each form other than the dialog is recorded once, so a box that stays open across
        ' several ticks is counted only once.
        Dim boxes As New List(Of Form)
        Dim clicked As Boolean = False
        ' The Forms timer ticks on the UI thread, through the message loop of the modal dialog or
        ' message box that action opens. This lets the ticks run while action is still blocked.
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick,
                Sub()
                    Dim others As List(Of Form) = Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot dialog).ToList()
                    For Each box As Form In others
                        If Not boxes.Contains(box) Then boxes.Add(box)
                        ' Setting DialogResult on a modal form closes it, and its caller receives
                        ' Cancel.
                        box.DialogResult = DialogResult.Cancel
                    Next
                    If others.Count > 0 OrElse dialog Is Nothing Then Return
                    ' Example with an empty list: the first tick posts the 确定 click and its
                    ' message box opens. The next tick cancels the box and counts it as 1. The
                    ' tick after that finds no box and closes the dialog, so CanGo stays False.
                    If clicked Then dialog.Close() Else dialog.BeginInvoke(New Action(AddressOf dialog.ButtonOK.PerformClick))
                    clicked = True
                End Sub
            timer.Start()
            action()
        End Using
        Return boxes.Count
    End Function

    <Fact>
    Public Sub TheHostRunsTheCommandAndItEndsAtTheLicenceGate()
        ' Closing standard input makes the host's ReadLine return Nothing, which ends the host's
        ' command loop after dwgseparate has run.
        Dim host As New ProcessStartInfo("mono", "acad.exe DWGSeparateDWGSeparate.dll") With {
            .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory,
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Using acad As Process = Process.Start(host)
            acad.StandardInput.WriteLine("dwgseparate")
            acad.StandardInput.Close()
            ' Past the gate the dialog would wait for the user and the host would not end.
            Dim output As Task(Of String) = acad.StandardOutput.ReadToEndAsync()
            Assert.True(acad.WaitForExit(60000))
            ' One prompt before the command and one after it, with nothing in between, show that
            ' the command wrote nothing to the console and returned without waiting for the
            ' dialog.
            Assert.Equal("Command: Command: ", output.Result)
        End Using
    End Sub

    <Fact>
    Public Sub OKNeedsADrawingAndAnOutputFolder()
        ' The first dialog is the full version and the other two are trial dialogs, so the
        ' inherited 确定 check is tested on both.
        Dim empty As New BRAVETIX_FrmNoAds, noFolder As New BRAVETIX_FrmAds, ready As New BRAVETIX_FrmAds
        noFolder.ListBox1.Items.Add("plan.dwg")
        noFolder.TextBox1.Text = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())
        ready.ListBox1.Items.Add("plan.dwg")
        ready.TextBox1.Text = IO.Path.GetTempPath()
        For Each dialog As BRAVETIX_FrmNoAds In {empty, noFolder, ready}
            Dim boxes As Integer = Answering(Sub() AutoCAD.Application.ShowModalDialog(dialog), dialog)
            ' Each refused dialog shows exactly one message box and leaves CanGo False. The ready
            ' dialog shows no box and sets CanGo True.
            Assert.Equal(If(dialog Is ready, "0 True", "1 False"), boxes & " " & dialog.CanGo)
        Next
    End Sub

    <Fact>
    Public Sub OnlyANewerVersionOnTheServerOffersTheUpdate()
        Dim folder As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
        Dim server As String = IO.Path.Combine(folder, "server.xml")
        ' Url is a local file path here, which XDocument.Load also accepts.
        IO.File.WriteAllText(IO.Path.Combine(folder, "BRAVETIXVersion.xml"), "<X><Version>1.9.0</Version><Url>" & server & "</Url></X>")
        ' UpdateEXE starts with a backslash because the check joins paths & UpdateEXE as plain
        ' text, not with Path.Combine.
        Dim check As Action = Sub() CheckVersionFunc.CheckVersionForUpdate(folder, "BRAVETIXVersion.xml", "\BRAVETIXAutoUpdate.exe", "更新", "点击确定进行更新？")

        ' 1.10.0 is newer than 1.9.0 as a version, though not as text.
        IO.File.WriteAllText(server, "<X><Version>1.10.0</Version></X>")
        ' The single box is the update question. The timer answers it with Cancel, so no updater
        ' starts.
        Assert.Equal(1, Answering(check))
        IO.File.WriteAllText(server, "<X><Version>1.9.0</Version></X>")
        ' A server version equal to the installed one asks nothing.
        Assert.Equal(0, Answering(check))
    End Sub

End Class
