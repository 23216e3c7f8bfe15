' Stand-in for the H2.Sekisan library's VB6_Kihon, the estimating system's basic-settings dialog.
' Show_Kihon shows the setting it is handed (パラメータセンタ設定) beside its initial value (初期値);
' OK returns True with the edited value as 設定値, Cancel returns False.
Imports System.Drawing
Imports System.Windows.Forms

Namespace H2.Sekisan

    Public Class VB6_Kihon
        Public Function Show_Kihon(ByVal Hash_txt As Dictionary(Of String, Object)) As Boolean
            Using frm As New Form With {.Text = Convert.ToString(Item(Hash_txt, "モード")), .FormBorderStyle = FormBorderStyle.FixedDialog, .ClientSize = New Size(420, 130), .StartPosition = FormStartPosition.CenterScreen, .MaximizeBox = False, .MinimizeBox = False}
                Dim value As New TextBox With {.Text = Convert.ToString(Item(Hash_txt, "パラメータセンタ設定")), .Location = New Point(100, 12), .Width = 300}
                Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(240, 90)}
                Dim cancel As New Button With {.Text = "キャンセル", .DialogResult = DialogResult.Cancel, .Location = New Point(325, 90)}
                frm.Controls.AddRange(New Control() {
                    New Label With {.Text = "設定値", .Location = New Point(12, 15), .AutoSize = True}, value,
                    New Label With {.Text = "初期値", .Location = New Point(12, 50), .AutoSize = True},
                    New Label With {.Text = Convert.ToString(Item(Hash_txt, "初期値")), .Location = New Point(100, 50), .AutoSize = True},
                    ok, cancel})
                frm.AcceptButton = ok
                frm.CancelButton = cancel
                If frm.ShowDialog() <> DialogResult.OK Then Return False
                Hash_txt("設定値") = value.Text
                Return True
            End Using
        End Function

        Private Shared Function Item(ByVal Hash_txt As Dictionary(Of String, Object), ByVal key As String) As Object
            Return If(Hash_txt.ContainsKey(key), Hash_txt(key), "")
        End Function
    End Class

End Namespace
