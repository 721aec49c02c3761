''' <summary>
''' The full version's dialog: the drawings to split and the folder that the sheets go to.
''' </summary>
Public Class BRAVETIX_FrmNoAds
    Inherits Form

    ''' <summary>
    ''' 0 试用版, 1 完善版
    ''' </summary>
    Public _RightFlag As Integer
    ''' <summary>
    ''' True once 确定 has checked the drawings and the output folder.
    ''' </summary>
    Public CanGo As Boolean = False

    ''' <summary>
    ''' Holds the chosen drawing paths as plain strings, in the order they were added; 确定 only
    ''' checks that there is at least one.
    ''' </summary>
    Friend WithEvents ListBox1 As ListBox
    Friend WithEvents ButtonAdd As Button
    Friend WithEvents ButtonRemove As Button
    Friend WithEvents TextBox1 As TextBox
    Friend WithEvents ButtonBrowse As Button
    Friend WithEvents ButtonOK As Button
    Friend WithEvents ButtonCancel As Button

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.ListBox1 = New ListBox()
        Me.ButtonAdd = New Button()
        Me.ButtonRemove = New Button()
        Me.TextBox1 = New TextBox()
        Me.ButtonBrowse = New Button()
        Me.ButtonOK = New Button()
        Me.ButtonCancel = New Button()
        Me.ListBox1.Location = New System.Drawing.Point(12, 12)
        Me.ListBox1.SelectionMode = SelectionMode.MultiExtended
        Me.ListBox1.Size = New System.Drawing.Size(360, 160)
        Me.ButtonAdd.Location = New System.Drawing.Point(384, 12)
        Me.ButtonAdd.Text = "添加图纸"
        Me.ButtonRemove.Location = New System.Drawing.Point(384, 44)
        Me.ButtonRemove.Text = "移除"
        Me.TextBox1.Location = New System.Drawing.Point(12, 184)
        Me.TextBox1.Size = New System.Drawing.Size(360, 21)
        Me.ButtonBrowse.Location = New System.Drawing.Point(384, 182)
        Me.ButtonBrowse.Text = "输出目录"
        Me.ButtonOK.Location = New System.Drawing.Point(216, 220)
        Me.ButtonOK.Text = "确定"
        Me.ButtonCancel.Location = New System.Drawing.Point(297, 220)
        Me.ButtonCancel.Text = "取消"
        Me.AcceptButton = Me.ButtonOK
        Me.CancelButton = Me.ButtonCancel
        Me.ClientSize = New System.Drawing.Size(472, 255)
        Me.Controls.AddRange(New Control() {Me.ListBox1, Me.ButtonAdd, Me.ButtonRemove, Me.TextBox1, Me.ButtonBrowse, Me.ButtonOK, Me.ButtonCancel})
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Text = "图纸拆分"
    End Sub

    Private Sub ButtonAdd_Click(sender As Object, e As EventArgs) Handles ButtonAdd.Click
        Using dlg As New OpenFileDialog
            dlg.Filter = "AutoCAD 图形 (*.dwg)|*.dwg"
            dlg.Multiselect = True
            ' The picked paths are appended to what is already listed, and nothing stops the same
            ' drawing from being listed twice.
            If dlg.ShowDialog(Me) = DialogResult.OK Then ListBox1.Items.AddRange(dlg.FileNames)
        End Using
    End Sub

    Private Sub ButtonRemove_Click(sender As Object, e As EventArgs) Handles ButtonRemove.Click
        ' Each removal shrinks SelectedItems, so the loop takes index 0 again until nothing is
        ' selected, rather than walking a collection that changes under it.
        Do While ListBox1.SelectedItems.Count > 0
            ListBox1.Items.Remove(ListBox1.SelectedItems(0))
        Loop
    End Sub

    Private Sub ButtonBrowse_Click(sender As Object, e As EventArgs) Handles ButtonBrowse.Click
        Using dlg As New FolderBrowserDialog
            If dlg.ShowDialog(Me) = DialogResult.OK Then TextBox1.Text = dlg.SelectedPath
        End Using
    End Sub

    ''' <summary>
    ''' The list is checked before the folder, so an empty list gets the first message. Only when
    ''' both checks pass is CanGo set, and the caller reads CanGo after the dialog has closed. An
    ''' empty folder box fails Directory.Exists.
    ''' </summary>
    Private Sub ButtonOK_Click(sender As Object, e As EventArgs) Handles ButtonOK.Click
        If ListBox1.Items.Count = 0 Then
            MessageBox.Show("请添加要拆分的图纸")
        ElseIf Not IO.Directory.Exists(TextBox1.Text) Then
            MessageBox.Show("输出目录不存在")
        Else
            CanGo = True
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' CanGo is cleared so that a dialog shown again after a successful 确定 does not report success
    ''' on Cancel.
    ''' </summary>
    Private Sub ButtonCancel_Click(sender As Object, e As EventArgs) Handles ButtonCancel.Click
        CanGo = False
        Me.Close()
    End Sub

End Class
