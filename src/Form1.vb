''' <summary>
''' Converts a fixed-record binary contest log into a text log with one line per contact, all during
''' form load. Form1_Load checks for the ini file beside the executable, and ini_read supplies the
''' input path. Button1_sub_2 then reads the header and each record, lays out date, call, exchanges,
''' band, mode and remarks in fixed columns, and writes them to a new file next to the input.
''' Decoding relies on the structures, file numbers and names shared through Module1. After the loop
''' the QSO count is saved to the ini file and the application exits, so the form never waits for
''' user input.
''' </summary>
Public Class Form1
    ''' <summary>
    ''' Count taken from the two header bytes; it bounds the record loop and is saved to the ini
    ''' file through qso_su_str.
    ''' </summary>
    Dim QSO_su As Integer
    Dim calls_ As String
    Dim ur_number As String
    Dim my_number As String
    Dim rmks As String
    Dim dupe_flag As Integer
    Dim utc_jst_flag As String
    Dim mode_code As Integer
    Dim band_code As Integer
    Dim mode As String
    Dim band As String
    Dim his As String
    Dim my As String
    Dim ymd As String
    Dim ymd_hm As String
    Dim ymd_hm_ As String
    Dim hhmm As String
    Dim bbuf As String
    Dim tmp As String
    Dim tmp1 As String
    Dim tmp2 As String
    Dim buf As String
    Dim buf1 As String
    Dim buf2 As String
    Dim buf3 As String
    Dim hm As String
    Dim op_name As String

    ''' <summary>
    ''' Reference point for the seconds value stored in each record; because it is Utc-kind, times
    ''' derived from it are not shifted by the local zone.
    ''' </summary>
    Public ReadOnly UnixEpoch As New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)

#Region "クラスメソッド"
    ''' <summary>
    ''' Converts to UTC first, so local and UTC values for the same instant give the same result;
    ''' fractional seconds are rounded away.
    ''' </summary>
    Public Function ToUnixTime(ByVal dateTime As DateTime) As Long
        dateTime = dateTime.ToUniversalTime()
        Dim timeSpan As TimeSpan = dateTime.Subtract(UnixEpoch)
        ToUnixTime = Math.Round(timeSpan.TotalSeconds)
    End Function

    ''' <summary>
    ''' The result keeps DateTimeKind.Utc from UnixEpoch, so it is already UTC.
    ''' </summary>
    Public Function FromUnixTime(ByVal unixTime As Long) As DateTime
        FromUnixTime = UnixEpoch.AddSeconds(unixTime)
    End Function
#End Region

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call Form1_Load_sub_2()
    End Sub

    ''' <summary>
    ''' If either check fails, a message names the missing file and the application ends without
    ''' converting anything.
    ''' </summary>
    Private Sub Form1_Load_sub_2()

        If System.IO.File.Exists(strPath & "ctestwin2zlog.ini") Then   'ファイル存在チェック
            Call ini_read()  'iniファイル読み込み

            '入力ファイルの存在チェック 
            If System.IO.File.Exists(ctestwin2zlog_in_name) Then
                Call Button1_sub_2()
            Else
                MessageBox.Show("入力ファイル [ " & ctestwin2zlog_in_name & " ] は存在しません。")
                Application.Exit()
            End If

        Else
            MessageBox.Show("設定ファイル [ " & strPath & "ctestwin2zlog.ini" & " ] は存在しません。")
            Application.Exit()
        End If

    End Sub

    Private Sub Button1_sub_2()

        Dim in_ymd As String = ""
        Dim out_ymd As String = ""
        Dim in_hmrz As String = ""
        Dim out_hmrz As String = ""
        Dim dst_type As String = ""

        Dim len_ur_number As Integer
        Dim len_my_number As Integer
        Dim freq_tmp As String
        Dim multi_call As String
        Dim tmp1() As String
        Dim tmp2() As String
        Dim my_buf1 As String

        '******************
        Dim fileNo As Integer = FreeFile() + 4
        ' The extension is dropped whatever its case or name, so the output never replaces the input.
        bbuf = System.IO.Path.ChangeExtension(ctestwin2zlog_in_name, Nothing)   'outファイルの用意
        ' For an input named log.dat the output becomes log_ctestwin2zlog.all in the same folder.
        ctestwin2zlog_out_name = bbuf & "_ctestwin2zlog.all"   'outファイルの用意

        ' Output mode replaces any earlier file of the same name.
        FileOpen(f_o, ctestwin2zlog_out_name, OpenMode.Output)
        ' The record length of 170 equals the summed size of InType3's fields.
        FileOpen(fileNo, ctestwin2zlog_in_name, OpenMode.Binary, , , 170)
        PrintLine(f_o, "zLog for Windows  Time=UTC   from ctestwin2zlog.exe  ver: " & ver & "   @EVVOTEC")


        ' Record number -1 makes FileGet read at the current position, so the header and then each
        ' record are read strictly in sequence without seeking.
        FileGet(fileNo, ch3, -1)       'ヘッダー部書き込み
        ' The count is little-endian: bytes 44 and 1 give 44 + 256 = 300 records. A zero count
        ' skips the loop and writes only the title line.
        QSO_su = ch3.qso_su_1 + (ch3.qso_su_2 * 256)

        'データー部の処理
        For cnt As Integer = 1 To QSO_su
            freq_tmp = ""
            multi_call = ""
            freq_str = ""


            FileGet(fileNo, cd3, -1)           'データー部書き込み
            ' Fixed-length fields are cut at the first null character and then trimmed of spaces.
            calls_ = Trim(fNullCut(cd3.callsign_))
            ur_number = Trim(fNullCut(cd3.ur_number_))
            my_number = Trim(fNullCut(cd3.my_number_))
            mode_code = cd3.mode_
            band_code = cd3.band_
            op_name = Trim(fNullCut(cd3.op_name_))

            rmks = Trim(fNullCut(cd3.rmks_))

            ' Each code maps to one mode name; the band table below works the same way.
            Select Case mode_code
                Case 0
                    mode = "CW"
                Case 1
                    mode = "RTTY"
                Case 2
                    mode = "SSB"
                Case 3
                    mode = "FM"
                Case 4
                    mode = "AM"
                Case 5
                    mode = "ATV"
                Case 6
                    mode = "SSTV"
                Case 7
                    mode = "PSK"
                Case 8
                    mode = "GMSK"
                Case 9
                    mode = "MFSK"
                Case 10
                    mode = "QPSK"
                Case 11
                    mode = "FSK"
            End Select

            Select Case band_code
                Case 0
                    band = "1.9M"
                Case 1
                    band = "3.5M"
                Case 2
                    band = "7M"
                Case 3
                    band = "10M"
                Case 4
                    band = "14M"
                Case 5
                    band = "18M"
                Case 6
                    band = "21M"
                Case 7
                    band = "24M"
                Case 8
                    band = "28M"
                Case 9
                    band = "50M"
                Case 10
                    band = "144M"
                Case 11
                    band = "430M"
                Case 12
                    band = "1200M"
                Case 13
                    band = "2400M"
                Case 14
                    band = "5600M"
                Case 15
                    band = "10G"
                Case 16
                    band = "24G"
                Case 17
                    band = "47G"
                Case 18
                    band = "75G"
                Case 19
                    band = "77G"
                Case 20
                    band = "135G"
                Case 21
                    band = "248G"
                Case 22
                    band = "136K"
            End Select

            ' Appending Hz and then deleting MHz leaves megahertz bands as bare numbers while
            ' others keep a unit: 7M becomes 7, 10G becomes 10GHz, 136K becomes 136KHz.
            band += "Hz"
            band = Replace(band, "MHz", "", , , CompareMethod.Binary)

            ' The four bytes are a little-endian count of seconds since UnixEpoch; t1 to t4 of 0,
            ' 0, 0, 1 give 16777216. A Double holds any four-byte sum exactly.
            Dim t4_ As Double = cd3.t4 * (2 ^ 24)      '16777216
            Dim t3_ As Double = cd3.t3 * (2 ^ 16)      '65536
            Dim t2_ As Double = cd3.t2 * (2 ^ 8)
            Dim t1_ As Double = cd3.t1

            Dim epoch As Double = t1_ + t2_ + t3_ + t4_


            ' The text is split at spaces, and its layout follows the current culture. A time part
            ' such as 3:04:05 splits into 3, 04 and 05 and becomes 03:04, dropping the seconds.
            tmp = FromUnixTime(epoch).ToString
            tmp1 = tmp.Split(" ") : in_ymd = Trim(tmp1(0))
            in_hmrz = Trim(tmp1(1)) : tmp2 = in_hmrz.Split(":") : out_hmrz = Strings.Right("0" & tmp2(0), 2) & ":" & tmp2(1)

            ' 日を出力
            ymd_hm = in_ymd & " " & out_hmrz
            rmks = Trim(rmks)

            buf = ""
            buf += ymd_hm & " "
            ' The call is padded with ten spaces and cut to 13, so calls of 3 to 13 characters
            ' fill exactly 13 columns and longer ones are truncated.
            buf += Strings.Left(calls_ & Space(10), 13)

            ' Phone modes carry a two-character report, the others three, and the rest of each
            ' exchange is the number. In SSB, 59013 gives 59 and 013; in CW, 599013 gives 599 and
            ' 013. Math.Max keeps the Mid length from going negative when an exchange is shorter
            ' than its report.
            If mode = "SSB" Or mode = "AM" Or mode = "FM" Then
                len_ur_number = Len(ur_number) : buf1 = Strings.Left(ur_number, 2) & Space(2) : buf2 = Mid(ur_number, 3, Math.Max(len_ur_number - 2, 0))  ' 59受信
                len_my_number = Len(my_number) : my_buf1 = Strings.Left(my_number, 2) & Space(2) : buf3 = Mid(my_number, 3, Math.Max(len_my_number - 1, 0)) '59送信
            Else
                len_ur_number = Len(ur_number) : buf1 = Strings.Left(ur_number, 3) & Space(1) : buf2 = Mid(ur_number, 4, Math.Max(len_ur_number - 3, 0))  ' nnn受信
                len_my_number = Len(my_number) : my_buf1 = Strings.Left(my_number, 3) & Space(1) : buf3 = Mid(my_number, 4, Math.Max(len_my_number - 3, 0)) '013送信
            End If

            buf += buf1
            ' Report columns are 4 wide and number columns exactly 8 wide, padded or truncated.
            buf += Strings.Left(buf2 & Space(8), 8)        'rst
            buf += my_buf1
            buf += Strings.Left(buf3 & Space(8), 8)
            buf += "-" & Space(5) & "-" & Space(5)

            buf += Strings.Left(band & Space(5), 5) & Strings.Left(mode & Space(5), 5) & "1  "

            rmks = Trim(rmks)
            ' Tabs are removed so they do not end up inside a token or in the output line.
            rmks = Replace(rmks, vbTab, "", , , CompareMethod.Binary)

            If Trim(rmks) <> "" Then
                '周波数の注入
                If InStr(rmks, " ", CompareMethod.Binary) > 0 And InStr(rmks, "MHz", CompareMethod.Binary) > 0 Then
                    Dim sp_re() As String = Nothing
                    sp_re = rmks.Split(" ")

                    For i As Integer = sp_re.GetLowerBound(0) To sp_re.GetUpperBound(0)
                        If InStr(rmks, " ", CompareMethod.Binary) > 0 Then
                            If InStr(sp_re(i), "MHz", CompareMethod.Binary) > 0 Then
                                freq_tmp = Replace(sp_re(i), "MHz", "", , , CompareMethod.Binary)
                                ' Val reads the leading number, and the product in kHz is rounded
                                ' into the Integer freq on assignment; a token with no leading
                                ' number gives 0.
                                freq = Val(freq_tmp) * 1000
                                freq_str = freq.ToString
                            Else
                                multi_call &= " " & sp_re(i)     ' マルチ局コールを検出した時の入れるための空の変数
                            End If
                        End If
                    Next

                ElseIf InStr(rmks, "MHz", CompareMethod.Binary) > 0 Then
                    freq_tmp = Replace(rmks, "MHz", "", , , CompareMethod.Binary)
                    freq = Val(freq_tmp) * 1000
                    freq_str = freq.ToString
                End If
            End If

            ' The line ends with the multi_call text, then the operator name between %% marks,
            ' then the frequency in parentheses, each part only when present.
            If Trim(op_name) <> "" Then
                If Trim(freq_str) <> "" Then
                    buf += multi_call & " %%" & op_name & "%%  " & "(" & freq_str & ")"
                Else
                    buf += multi_call & " %%" & op_name & "%%"
                End If
            ElseIf Trim(op_name) = "" Then
                If Trim(freq_str) <> "" Then
                    buf += multi_call & " (" & freq_str & ")"
                Else
                    buf += multi_call
                End If
            End If

            PrintLine(f_o, buf)

        Next

        ' Both files are closed before ini_write and the exit, so the output is complete on disk.
        FileClose(f_o)       '後始末　 各処理の終わりに行う必要あり
        FileClose(fileNo)

        '******************

        qso_su_str = QSO_su.ToString      'Stringに変換

        ' qso_su_str carries the header's record count into the ini file.
        Call ini_write()    'iniファイルを書き込み
        Application.Exit()  '--- プログラムの終了

    End Sub

End Class
