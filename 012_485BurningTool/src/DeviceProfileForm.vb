' The dialog that edits the device profile document: a grid bound to the profiles, and OK and
' Cancel. OK validates and saves to the store before it closes; a document the store refuses
' keeps the dialog open with the reason.
Imports Newtonsoft.Json

Public Class DeviceProfileForm
    Inherits Form

    Private ReadOnly document As DeviceProfileDocument
    Private ReadOnly storePath As String
    Private ReadOnly binding As New BindingSource()
    Private ReadOnly grid As New DataGridView()

    Public Sub New(document As DeviceProfileDocument, storePath As String)
        ' Edits a copy, so a cancelled dialog leaves the caller's document as it was.
        Me.document = JsonConvert.DeserializeObject(Of DeviceProfileDocument)(JsonConvert.SerializeObject(document))
        Me.storePath = storePath
        Text = "设备配置"
        Size = New Size(720, 420)
        StartPosition = FormStartPosition.CenterParent
        binding.DataSource = Me.document.Profiles
        grid.Dock = DockStyle.Fill
        grid.AutoGenerateColumns = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        For Each column In {("DeviceType", "设备类型"), ("Name", "名称"), ("Protocol", "协议"), ("DataLength", "数据长度"), ("BlockLength", "块长度")}
            grid.Columns.Add(New DataGridViewTextBoxColumn With {.DataPropertyName = column.Item1, .Name = column.Item1, .HeaderText = column.Item2})
        Next
        grid.DataSource = binding
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .AutoSize = True}
        Dim cancelButton As New Button With {.Text = "取消", .DialogResult = DialogResult.Cancel}
        Dim okButton As New Button With {.Text = "确定"}
        AddHandler okButton.Click, Sub()
                                       If SaveChanges() Then DialogResult = DialogResult.OK
                                   End Sub
        buttons.Controls.AddRange({cancelButton, okButton})
        Controls.Add(grid)
        Controls.Add(buttons)
        Me.CancelButton = cancelButton
    End Sub

    Private Function SaveChanges() As Boolean
        Try
            grid.EndEdit()
            binding.EndEdit()
            DeviceProfileStore.Save(document, storePath)
            Return True
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "设备配置", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End Try
    End Function
End Class
