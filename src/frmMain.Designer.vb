<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents lbl_СубъектРФ As Label
    Friend WithEvents lbl_Лесничество As Label
    Public WithEvents btn_Контроль12 As Button
    Public WithEvents btn_Контроль13 As Button

    Private Sub InitializeComponent()
        Me.lbl_СубъектРФ = New Label
        Me.cmbox_СубъектРФ = New ComboBox
        Me.lbl_Лесничество = New Label
        Me.cmbox_Лесничество = New ComboBox
        Me.btn_Контроль12 = New Button
        Me.btn_Контроль13 = New Button
        Me.SuspendLayout()
        Me.lbl_СубъектРФ.AutoSize = True
        Me.lbl_СубъектРФ.Location = New Point(12, 15)
        Me.lbl_СубъектРФ.Text = "Субъект РФ"
        Me.cmbox_СубъектРФ.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cmbox_СубъектРФ.Location = New Point(110, 12)
        Me.cmbox_СубъектРФ.Size = New Size(300, 21)
        Me.lbl_Лесничество.AutoSize = True
        Me.lbl_Лесничество.Location = New Point(12, 45)
        Me.lbl_Лесничество.Text = "Лесничество"
        Me.cmbox_Лесничество.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cmbox_Лесничество.Location = New Point(110, 42)
        Me.cmbox_Лесничество.Size = New Size(300, 21)
        Me.btn_Контроль12.Location = New Point(110, 75)
        Me.btn_Контроль12.Size = New Size(145, 28)
        Me.btn_Контроль12.Text = "Контроль 12-ГЛР"
        Me.btn_Контроль13.Location = New Point(265, 75)
        Me.btn_Контроль13.Size = New Size(145, 28)
        Me.btn_Контроль13.Text = "Контроль 13-ГЛР"
        Me.ClientSize = New Size(424, 115)
        Me.Controls.Add(Me.lbl_СубъектРФ)
        Me.Controls.Add(Me.cmbox_СубъектРФ)
        Me.Controls.Add(Me.lbl_Лесничество)
        Me.Controls.Add(Me.cmbox_Лесничество)
        Me.Controls.Add(Me.btn_Контроль12)
        Me.Controls.Add(Me.btn_Контроль13)
        Me.Text = "Контроль 12-ГЛР и 13-ГЛР"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Using conn As New OleDb.OleDbConnection(String.Format(strConnBD, strBD))
            Dim da As New OleDb.OleDbDataAdapter("SELECT * FROM Словарь_СубъектовРФ", conn)
            da.Fill(ds, "Словарь_СубъектовРФ")
            da = New OleDb.OleDbDataAdapter("SELECT * FROM Словарь_Лесничеств", conn)
            da.Fill(ds, "Словарь_Лесничеств")
        End Using
        cmbox_СубъектРФ.DisplayMember = "НаименованиеСубъектаРФ"
        cmbox_СубъектРФ.ValueMember = "КодСубъектаРФ"
        cmbox_СубъектРФ.DataSource = ds.Tables("Словарь_СубъектовРФ")
    End Sub

    ' "*" stands first and means all units of the region.
    Private Sub cmbox_СубъектРФ_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbox_СубъектРФ.SelectedIndexChanged
        Dim les As DataTable = ds.Tables("Словарь_Лесничеств").Clone
        les.Rows.Add(les.NewRow)
        les.Rows(0)("КодЛесничества") = "*"
        les.Rows(0)("НаименованиеЛесничества") = "*"
        For Each r_ In From r In ds.Tables("Словарь_Лесничеств") Where r.Field(Of String)("КодСубъектаРФ") = cmbox_СубъектРФ.SelectedValue.ToString
            les.ImportRow(r_)
        Next
        cmbox_Лесничество.DisplayMember = "НаименованиеЛесничества"
        cmbox_Лесничество.ValueMember = "КодЛесничества"
        cmbox_Лесничество.DataSource = les
    End Sub

    ' Each check runs for the chosen region and unit; the log it wrote is then opened in Notepad.
    Private Sub btn_Контроль12_Click(sender As Object, e As EventArgs) Handles btn_Контроль12.Click
        n_Контроль_12()
        procNotepad = Process.Start("notepad", fileErrors)
    End Sub

    Private Sub btn_Контроль13_Click(sender As Object, e As EventArgs) Handles btn_Контроль13.Click
        n_Контроль_13()
        procNotepad = Process.Start("notepad", fileErrors)
    End Sub

End Class
