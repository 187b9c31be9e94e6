''' <summary>
''' RXマイコン クラス
''' 
''' <remarks>RXの ID IDコード変換</remarks>
''' </summary>
Friend Class RXPageClass


#Region " sub "


    ''' <summary>
    ''' ユーザブートエリア設定 クラスコンストラクタ
    ''' </summary>
    ''' <param name="index">送信データバッファインデックス</param>
    Friend Sub New(ByVal index As Integer)
        ' The object keeps no fields; constructing it only fills gbTxbuf from index+6 through
        ' index+42 with values from DAT(infoCPU.IndexCPU).
        SetTxData(index)
    End Sub

    ''' <summary>
    ''' 送信データ情報設定
    ''' </summary>
    ''' <param name="index">送信データバッファインデックス</param>
    Private Sub SetTxData(ByVal index As Integer)
        Dim sLng As Long

        'ユーザブート情報 ユーザブートエリアの空間設定
        gbTxbuf(6 + index) = CByte(gbRXFswAdrStart >> 8 And &HFF)
        ' Only the low 16 bits of each address are sent, high byte first: &H1234 puts &H12 at
        ' index+6 and &H34 at index+7.
        gbTxbuf(7 + index) = CByte(gbRXFswAdrStart And &HFF)
        gbTxbuf(8 + index) = CByte(gbRXFswAdrEnd >> 8 And &HFF)
        gbTxbuf(9 + index) = CByte(gbRXFswAdrEnd And &HFF)

        'プログラムサイズ
        sLng = DAT(infoCPU.IndexCPU).PgmLen
        ' Four bytes, most significant first: a length of &H12345 is sent as 00 01 23 45.
        gbTxbuf(10 + index) = CByte(sLng >> 24 And &HFF)
        gbTxbuf(11 + index) = CByte(sLng >> 16 And &HFF)
        gbTxbuf(12 + index) = CByte(sLng >> 8 And &HFF)
        gbTxbuf(13 + index) = CByte(sLng And &HFF)


        'セキュリティ
        gbTxbuf(14 + index) = CByte(frmMain.getRXSecuritySetting())

        'ループ設定
        gbTxbuf(15 + index) = DAT(infoCPU.IndexCPU).Loop_Type

        'P/C-WAITタイム値
        gbTxbuf(16 + index) = DAT(infoCPU.IndexCPU).Pwait_Type


        '消去ブロック情報設定
        gbTxbuf(17 + index) = DAT(infoCPU.IndexCPU).H8DF_block

        '消去ロジック情報
        sLng = DAT(infoCPU.IndexCPU).H8DF_G
        ' Same four-byte big-endian layout as the program size, at index+18 to index+21.
        gbTxbuf(18 + index) = CByte(sLng >> 24 And &HFF)
        gbTxbuf(19 + index) = CByte(sLng >> 16 And &HFF)
        gbTxbuf(20 + index) = CByte(sLng >> 8 And &HFF)
        gbTxbuf(21 + index) = CByte(sLng And &HFF)

        'ボーレート
        sLng = CLng(Convert0x(DAT(infoCPU.IndexCPU).BaudRate))
        ' Clamped so it fits the two bytes below; a converted rate of 115200 is sent as FF FF.
        If sLng > 65535 Then sLng = 65535
        gbTxbuf(22 + index) = CByte(sLng >> 8 And &HFF)
        gbTxbuf(23 + index) = CByte(sLng And &HFF)
        'RXマイコン動作モード
        gbTxbuf(24 + index) = DAT(infoCPU.IndexCPU).Ispkind
        '内蔵フラッシュ種別
        gbTxbuf(25 + index) = DAT(infoCPU.IndexCPU).MRomPattern
        'IDコード設定
        gbTxbuf(26 + index) = CByte(Convert0x(DAT(infoCPU.IndexCPU).dev_code0))
        gbTxbuf(27 + index) = CByte(Convert0x(DAT(infoCPU.IndexCPU).dev_code1))
        gbTxbuf(28 + index) = CByte(Convert0x(DAT(infoCPU.IndexCPU).dev_code2))
        gbTxbuf(29 + index) = CByte(Convert0x(DAT(infoCPU.IndexCPU).dev_code3))

        ' True only when gbEndian equals &H81, since that value already has the high bit set. In
        ' that case the ID bytes at index+26 to index+29 are replaced by the 32nd comma-separated
        ' field of SplitBuff for the current CPU, high byte first.
        If ( _
            ( _
                ( _
                    gbEndian And &H80 _
                    ) <> 0) AndAlso ( _
                    gbEndian = 1 + &H80 _
                    ) _
            ) Then
            Dim strID(31) As String
            ' Split sizes the array itself, so a line with fewer than 32 fields makes strID(31)
            ' throw.
            strID = Split(SplitBuff(infoCPU.IndexCPU), ",")
            sLng = Convert0x(Trim(strID(31)))
            gbTxbuf(26 + index) = CByte(sLng >> 24 And &HFF)
            gbTxbuf(27 + index) = CByte(sLng >> 16 And &HFF)
            gbTxbuf(28 + index) = CByte(sLng >> 8 And &HFF)
            gbTxbuf(29 + index) = CByte(sLng And &HFF)
        End If

        '通信方式 0:UART モード
        gbTxbuf(30 + index) = CByte(DAT(infoCPU.IndexCPU).mode)
        '整倍数
        gbTxbuf(31 + index) = CByte(DAT(infoCPU.IndexCPU).hisuu)
        '底倍数
        gbTxbuf(32 + index) = CByte(DAT(infoCPU.IndexCPU).teibai0)
        gbTxbuf(33 + index) = CByte(DAT(infoCPU.IndexCPU).teibai1)

        'データオフセット
        sLng = DAT(infoCPU.IndexCPU).start_adr
        ' Start address goes to index+34 to index+37 and offsetDATA to index+38 to index+41, both
        ' big-endian like the program size.
        gbTxbuf(34 + index) = CByte(sLng >> 24 And &HFF)
        gbTxbuf(35 + index) = CByte(sLng >> 16 And &HFF)
        gbTxbuf(36 + index) = CByte(sLng >> 8 And &HFF)
        gbTxbuf(37 + index) = CByte(sLng And &HFF)

        sLng = DAT(infoCPU.IndexCPU).offsetDATA
        gbTxbuf(38 + index) = CByte(sLng >> 24 And &HFF)
        gbTxbuf(39 + index) = CByte(sLng >> 16 And &HFF)
        gbTxbuf(40 + index) = CByte(sLng >> 8 And &HFF)
        gbTxbuf(41 + index) = CByte(sLng And &HFF)

        'ログ制御 0:OFF 1:ON
        gbTxbuf(42 + index) = 0
    End Sub

#End Region
End Class
