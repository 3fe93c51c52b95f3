''' <summary>
''' Tests drive the main window and the shared routines it calls, checking channel state, label
''' text, error box messages and Shift_JIS conversion. MsgText captures a message box's text by
''' closing it from a timer while the code under test waits on it. All tests share the single
''' DefInstance window and pintChn, so the refused second open depends on the click that opened the
''' channel first.
''' </summary>
Public Class BscVbPTest

    'メッセージボックスを閉じて、その文字を返す
    Private Shared Function MsgText(ByVal fnc As Action) As String
        Dim strMsg As String = Nothing
        ' A WinForms timer ticks on the UI thread, so it fires while the modal box runs its own
        ' message loop.
        Dim tmrMsg As New Timer With {.Interval = 300}
        AddHandler tmrMsg.Tick,
            Sub()
                For Each frmMsg As Form In Application.OpenForms
                    ' Any open form other than the main window is taken to be the message box.
                    If frmMsg IsNot frmBscVB.DefInstance Then
                        tmrMsg.Stop()
                        strMsg = frmMsg.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(frmMsg)
                        frmMsg.Close()
                        Exit For
                    End If
                Next
            End Sub
        tmrMsg.Start()
        fnc()
        ' If no box appeared, strMsg stays Nothing.
        tmrMsg.Stop()
        Return strMsg
    End Function

    <Fact>
    Public Sub OpenChannel()
        Dim blnRtn As Boolean = True
        frmBscVB.DefInstance.Show()
        frmBscVB.DefInstance.txtChn.Text = "1"
        frmBscVB.DefInstance.cmdOpen.PerformClick()
        Assert.Equal(1, pintChn)
        Assert.Equal("== 回線オープン ==", frmBscVB.DefInstance.lblStat.Text)
        '二度目は拒否される
        Assert.Equal("Error [5] 回線は既にオープンされています", MsgText(Sub() blnRtn = Open_Fnc()))
        Assert.False(blnRtn)
    End Sub

    <Fact>
    Public Sub ErrMsgRules()
        '符号ビットを落として探すが、表示はそのまま
        Assert.Equal("Error [8012] 送信処理で相手局が無応答", MsgText(Sub() Dsp_ErrMsg(&H8012S)))
        Assert.Equal("Error [63] その他通信ｴエラー", MsgText(Sub() Dsp_ErrMsg(99)))
    End Sub

    <Fact>
    Public Sub ConvShiftJis()
        Dim bytDat() As Byte = Nothing
        ' In Shift_JIS "A" and "B" take one byte each and "あ" takes two, giving 4.
        Assert.Equal(4, CONV_STR_BYTE("AあB", bytDat))
        Assert.Equal(4, bytDat.Length)
        Assert.Equal("AあB", CONV_BYTE_STR(bytDat, 4))
        'Shift_JISに無い文字は "?"
        CONV_STR_BYTE("한", bytDat)
        ' The one unmapped character becomes the single byte &H3F.
        Assert.Equal(New Byte() {&H3F}, bytDat)
    End Sub
End Class
