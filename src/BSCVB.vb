''' <summary>
''' Declares the entry points of a native line-communication library and adds a few helpers around
''' them. All calls share the channel number in pintChn, so it must be set before Open_Fnc runs.
''' Open_Fnc opens that channel in BSC form with a fixed protocol, mode and speed. Only when the
''' open succeeds does it apply timer and retry settings. On failure it passes the library's return
''' code to Dsp_ErrMsg, which shows a message box. CONV_STR_BYTE and CONV_BYTE_STR convert between
''' strings and the Shift_JIS byte buffers taken by the send and receive declarations.
''' </summary>
Module BSCVB
    'Parameter 
    '実際に使うチャンネル
    Public pintChn As Short

    'DLL関数
    'チャネル初期設定
    Public Declare Function initial Lib "HI-NET32USB.dll" (ByVal ch As Short) As Short
    'バッファサイズ、受け渡し単位の設定
    Public Declare Function bsizeset Lib "HI-NET32USB.dll" (ByVal ch As Short, ByVal Bsiz As Short) As Short
    'パディング文字数設定
    Public Declare Function padset Lib "HI-NET32USB.dll" (ByVal ch As Short, ByVal Lpad As Short, ByVal Lpadl As Short, ByVal Tpad As Short, ByVal Tpadl As Short) As Short
    '同期有り無し文字数設定
    Public Declare Function syncset Lib "HI-NET32USB.dll" (ByVal ch As Short, ByVal Synccd As Short, ByVal Synccdl As Short) As Short
    'タイマー値設定
    Public Declare Function timerset Lib "HI-NET32USB.dll" (ByVal ch As Short, ByVal Tm1 As Short, ByVal Tm2 As Short, ByVal Tm3 As Short, ByVal Tm4 As Short, ByVal TM5 As Short) As Short
    'チャネルオープン
    Public Declare Function bscopen Lib "HI-NET32USB.dll" (ByVal ch As Short, ByVal Id1 As String, ByVal Id2 As String, ByVal MODE As Short, ByVal PROT As Short, ByVal BPS As Short) As Short
    ''' <summary>
    ''' NEC-protocol counterparts of bscopen, without comments of their own; nec2send and nec3send
    ''' below take the matching address arguments.
    ''' </summary>
    Public Declare Function nec2open Lib "HI-NET32USB.dll" (ByVal ch As Short, ByVal PROT As Short, ByVal BPS As Short, ByVal ISAUA As String, ByVal MODE As Short) As Short
    Public Declare Function nec3open Lib "HI-NET32USB.dll" (ByVal ch As Short, ByVal PROT As Short, ByVal BPS As Short, ByVal sa As Short, ByRef oua As Byte, ByRef IUA As Byte, ByVal MODE As Short) As Short
    ' チャネルクローズ
    Public Declare Function chclose Lib "HI-NET32USB.dll" (ByVal ch As Short) As Short
    '自動ダイアル電話発呼
    Public Declare Function telon Lib "HI-NET32USB.dll" (ByVal ch As Short, ByVal DIAL As String, ByVal TM As Short) As Short
    'マニュアルダイアル電話発呼
    Public Declare Function mtelon Lib "HI-NET32USB.dll" (ByVal ch As Short) As Short
    '電話切断
    Public Declare Function teloff Lib "HI-NET32USB.dll" (ByVal ch As Short) As Short
    '基本回線情報取得
    Public Declare Function rdtck Lib "HI-NET32USB.dll" (ByVal ch As Short) As Short
    '１バイト受信
    Public Declare Function hrecv Lib "HI-NET32USB.dll" (ByVal ch As Short, ByRef DAT As Byte) As Short
    '１バイト受信
    Public Declare Function hrecvx Lib "HI-NET32USB.dll" (ByVal ch As Short, ByRef DAT As Byte) As Short
    '任意長文字列送信NEC使用
    Public Declare Function nec2send Lib "HI-NET32USB.dll" (ByVal ch As Short, ByRef DAT As Byte, ByVal LENG As Short, ByVal OSA As Short, ByVal oua As Short, ByVal Em As Short) As Short
    '任意長文字列送信NEC使用
    Public Declare Function nec3send Lib "HI-NET32USB.dll" (ByVal ch As Short, ByRef DAT As Byte, ByVal LENG As Short, ByVal oua As Short, ByVal Em As Short) As Short
    '任意長文字列送信BSC使用
    Public Declare Function bscsend Lib "HI-NET32USB.dll" (ByVal ch As Short, ByRef DAT As Byte, ByVal LENG As Short, ByVal Em As Short) As Short
    'ファラセット送信
    Public Declare Function sendck Lib "HI-NET32USB.dll" (ByVal ch As Short) As Short
    'HI-TZ200のバージョンチェック
    Public Declare Function verget Lib "HI-NET32USB.dll" (ByVal ch As Short, ByVal Ver As String) As Short
    '各種リトライ機能設定
    Public Declare Function retryset Lib "HI-NET32USB.dll" (ByVal ch As Short, ByVal R1 As Short, ByVal R2 As Short, ByVal R3 As Short, ByVal R4 As Short, ByVal R5 As Short) As Short
    '受信バッファクリア
    Public Declare Function rbfclr Lib "HI-NET32USB.dll" (ByVal ch As Short) As Short
    '送信バッファクリア
    Public Declare Function sbfclr Lib "HI-NET32USB.dll" (ByVal ch As Short) As Short
    'NECポーリングオン
    Public Declare Function pollon Lib "HI-NET32USB.dll" (ByVal ch As Short, ByVal IUA As Short) As Short
    'NECポーリングオフ
    Public Declare Function polloff Lib "HI-NET32USB.dll" (ByVal ch As Short, ByVal IUA As Short) As Short
    'NECポーリングの状態読み取り
    Public Declare Function pollstat Lib "HI-NET32USB.dll" (ByVal ch As Short, ByVal IUA As Short) As Short
    'NECのポーリングウエイトに入る
    Public Declare Function ridget Lib "HI-NET32USB.dll" (ByVal ch As Short, ByRef ID As String) As Short

    'Subroutin
    Public Sub Dsp_ErrMsg(ByRef intErr As Short)
        'Error Message

        Dim strMsg As String

        ' Starts empty; every branch of the Select below assigns a message, including Case Else.
        strMsg = ""

        ' The &H7FFF mask clears the sign bit of the 16-bit code. For example, &H8011 (-32751)
        ' widens to &HFFFF8011 and masks to 17, so it gets the same text as 17.
        Select Case intErr And &H7FFF
            Case 2
                strMsg = "送信バッファオーバーフロー"
            Case 3
                strMsg = "モデムがつながっていない、または異常です"
            Case 4
                strMsg = "電話は既につながっています"
            Case 5
                strMsg = "回線は既にオープンされています"
            Case 6
                strMsg = "回線がオープンされていません"
            Case 9
                strMsg = "Ｉ／Ｏアドレスの設定が誤っています"
            ' Codes 17 to 19 and 20 to 22 share their texts pairwise, so 17 and 20 show the same
            ' message.
            Case 17, 20
                strMsg = "送信処理でDLE･EOTを受信した"
            Case 18, 21
                strMsg = "送信処理で相手局が無応答"
            Case 19, 22
                strMsg = "送信処理でＮＡＫを受信した"
            Case 23
                strMsg = "送信処理で中断を受け取った"
            Case 24
                strMsg = "ＷＡＣＫのリトライアウト"
            Case 25
                strMsg = "無通信タイムアウト"
            Case 26
                strMsg = "送信でのハードエラー"
            Case 27
                strMsg = "ＲＶＩ（送信反転）を受け取った"
            Case 28
                strMsg = "送信時にＥＯＴを受け取った"
            Case 33
                strMsg = "受信処理でＤＬＥ・ＥＯＴを受信した"
            Case 34
                strMsg = "受信処理でバッファを越えるデータを受信した"
            Case 35
                strMsg = "受信処理で受信監視タイムアウトになった"
            Case 49
                strMsg = "自動ダイアルのコマンドが誤っている"
            Case 53
                strMsg = "電話機が発呼禁止になっている"
            Case 54
                strMsg = "相手局が話し中"
            Case 56
                strMsg = "電話がかかってきた"
            Case 57
                strMsg = "電話接続後アンサートーンが返ってこない"
            Case 58
                strMsg = "電話接続後、相手局がでない"
            Case 59
                strMsg = "ダイアル終了後、回線が接続されない"
            ' Covers every unlisted code, including 0, 1 and anything above 59.
            Case Else
                strMsg = "その他通信ｴエラー"
        End Select

        ' Hex shows the unmasked code as 16 bits, so -32751 prints as "Error [8011]" even though
        ' its text was chosen by 17.
        strMsg = "Error [" + Hex(intErr) + "] " + strMsg
        ' MsgBox is modal, so the calling open or send path waits until the user closes it.
        MsgBox(strMsg)

    End Sub


    ''' <summary>
    ''' The result reflects only bscopen's return code; the timer and retry calls made after it do
    ''' not change the result.
    ''' </summary>
    Public Function Open_Fnc() As Boolean
        'Open Function

        'ヘッダー部
        Const Pf_TYPE As Short = &HE6
        'bsc_open関数とnec_open関数の戻り値
        Dim intRtn As Short
        '通信データ
        Dim b1(10), b2(10) As Byte
        'モード
        Dim Mode_ As Short
        'チェークサム系
        Dim Prot_ As Short
        '通信速度
        Dim Bps_ As Short
        ' Defaults to success, so only the failure branch has to assign the result.
        Open_Fnc = True
        ' Shows the status text on the main form before the open call below.
        frmBscVB.DefInstance.lblStat.Text = "== 回線オープン =="
        ' Refresh repaints the label immediately rather than waiting for the next message-loop
        ' pass.
        frmBscVB.DefInstance.lblStat.Refresh()

        'Bscヘッダー形式
        b1(0) = 0
        ' CStr of these zero bytes gives "0", so both ID strings passed to bscopen are "0".
        b2(0) = 0
        ' Pf_TYPE is &HE6, so the protocol argument is 230.
        Prot_ = Pf_TYPE
        Mode_ = 0
        '通信速度
        Bps_ = 5
        'チャネルアドレスオープン
        intRtn = bscopen(pintChn, CStr(b1(0)), CStr(b2(0)), Mode_, Prot_, Bps_)

        ' Zero from bscopen means the channel opened; any other value is treated as an error code.
        If intRtn <> 0 Then
            'エラー時のメッセージ呼び出し
            Dsp_ErrMsg(intRtn)
            Open_Fnc = False
        Else
            ' Timers and retries are set only here, after a successful open, so they apply to the
            ' channel that was just opened.
            intRtn = timerset(pintChn, 200, 20, 20, 10, 0)
            intRtn = retryset(pintChn, 5, 3, 5, 3, 10)
        End If

    End Function

    ''' <summary>
    ''' Replaces the caller's array with a new Shift_JIS one and returns its byte count. For
    ''' example, "Aあ" gives 3, with one byte for the letter and two for the kana.
    ''' </summary>
    Public Function CONV_STR_BYTE(ByRef strDat As String, ByRef bytData() As Byte) As Short

        bytData = System.Text.Encoding.GetEncoding("Shift_JIS").GetBytes(strDat)

        Dim intLen As Integer

        ' Encodes the string a second time, so the count always equals bytData.Length.
        intLen = System.Text.Encoding.GetEncoding("Shift_JIS").GetByteCount(strDat)

        ' CShort raises an OverflowException if the encoded text is longer than 32767 bytes.
        CONV_STR_BYTE = CShort(intLen)

    End Function

    Public Function CONV_BYTE_STR(ByRef bytDat() As Byte, ByRef intLen As Short) As String

        Dim strDat As String

        ' Decodes every element of the array, so zero bytes come back as NUL characters in the
        ' string.
        strDat = System.Text.Encoding.GetEncoding("Shift_JIS").GetString(bytDat)

        CONV_BYTE_STR = strDat
    End Function
End Module
