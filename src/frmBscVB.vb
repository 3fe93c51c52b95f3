''' <summary>
''' The main window. Open sets pintChn from txtChn and opens that channel with Open_Fnc.
''' </summary>
Friend Class frmBscVB
    Inherits Form

    '唯一の画面
    Public Shared DefInstance As New frmBscVB

    '状態表示
    Public lblStat As New Label
    'チャンネル入力
    Public txtChn As New TextBox
    'オープンボタン
    Public WithEvents cmdOpen As New Button

    Public Sub New()
        lblStat.SetBounds(12, 12, 260, 20)
        txtChn.SetBounds(12, 40, 60, 20)
        cmdOpen.SetBounds(84, 38, 100, 24)
        cmdOpen.Text = "Open"
        Me.Controls.AddRange(New Control() {lblStat, txtChn, cmdOpen})
    End Sub

    'スタート
    Public Shared Sub Main()
        Application.Run(DefInstance)
    End Sub

    Private Sub cmdOpen_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOpen.Click
        'チャンネル設定後にオープン
        pintChn = Val(txtChn.Text)
        Open_Fnc()
    End Sub
End Class
