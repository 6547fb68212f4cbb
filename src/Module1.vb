' Holds the shared state, binary record layouts and ini helpers that Form1 uses to convert the
' log. File numbers, input and output names, the frequency fields and the buffers ch3 and cd3 are
' module-level, so Form1 fills and reads them directly. ini_read and ini_write go through GetIni
' and PutIni, which wrap the Windows ANSI profile functions, and the ini file lives in the
' application's startup folder. fNullCut cuts fixed-length strings read from the binary file at
' their first null.
Imports VB = Microsoft.VisualBasic


Module Module1
    '共通データー
    Public Const ver As String = "0.04"
    ''' <summary>
    ''' The A aliases select the ANSI entry points, so strings are marshalled in the system code
    ''' page.
    ''' </summary>
    Public Declare Function WritePrivateProfileString Lib "KERNEL32.DLL" Alias "WritePrivateProfileStringA" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer '書込
    Public Declare Function GetPrivateProfileString Lib "KERNEL32.DLL" Alias "GetPrivateProfileStringA" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer '読込
    ''' <summary>
    ''' Ends in a backslash so file names can be appended directly.
    ''' </summary>
    Public strPath As String = System.Windows.Forms.Application.StartupPath & "\"
    Public band As String
    ''' <summary>
    ''' These initializers call FreeFile while no file is open here, so the offsets 0 to 3 give four
    ''' distinct numbers.
    ''' </summary>
    Public fileNo As Integer = FreeFile() + 2 '読み込み用
    Public fileNo3 As Integer = FreeFile() + 3
    Public f_o As Integer = FreeFile()      'csvファイル書き込み用
    Public f_z As Integer = FreeFile() + 1    'zLogデーターファイル書き込み用
    ''' <summary>
    ''' FileGet in Form1 fills these buffers, and each read overwrites them, so they hold only the
    ''' last header or record.
    ''' </summary>
    Public ch3 As InHeadType_3
    Public cd3 As InType3
    Public cd4 As InType4
    Public filename1 As String
    Public filename2 As String
    Public filename3 As String
    Public shp_in As Integer
    Public shp_out As Integer
    Public len_memo_l As Integer
    Public len_op_l As Integer
    Public len_c As Integer
    Public cnt As Integer
    Public len_call_h As Integer
    Public cont_name_h As String
    Public calls_q As String
    Public date_q As String
    Public calls_use_h As String
    Public ctestwin2zlog_in_name As String
    Public ctestwin2zlog_out_name As String
    Public qso_su_str As String
    ''' <summary>
    ''' freq_str is cleared before each record, while freq changes only when a remark contains a
    ''' frequency.
    ''' </summary>
    Public freq_str As String
    Public freq As Integer

    'iniファイル読み書き関数

#Region "iniファイル"
    ''' <summary>
    ''' Two count bytes, low then high, followed by a 14-character string make a 16-byte header that
    ''' Form1 reads once before the records.
    ''' </summary>
    Public Structure InHeadType_3     'ファイルヘッダー
        Public qso_su_1 As Byte
        Public qso_su_2 As Byte
        <VBFixedString(14)> Public t01 As String    't02 - t15のデーターが全て入る
    End Structure

    ''' <summary>
    ''' Counting each fixed string at its declared length, the fields total 170 bytes, the record
    ''' length passed to FileOpen. Callsign, received and sent exchanges fill the first 80 bytes,
    ''' mode sits at 80, band at 82, t1 to t4 at 88 to 91, the operator name at 96 and remarks at
    ''' 118. Changing any field's order or size shifts every later field onto the wrong bytes.
    ''' </summary>
    Public Structure InType3
        <VBFixedString(20)> Public callsign_ As String         'Callsign
        <VBFixedString(30)> Public ur_number_ As String        'UR.No
        <VBFixedString(30)> Public my_number_ As String        'My No
        Public mode_ As Byte
        Public b01_ As Byte
        Public band_ As Byte
        Public b02_ As Byte
        Public b020_ As Byte
        Public b021_ As Byte
        Public b022_ As Byte
        Public b023_ As Byte

        ''' <summary>
        ''' Time bytes, least significant first; Form1 combines them into seconds since UnixEpoch.
        ''' </summary>
        Public t1 As Byte
        Public t2 As Byte
        Public t3 As Byte
        Public t4 As Byte

        Public b024_ As Byte
        Public b025_ As Byte
        Public b026_ As Byte
        Public b027_ As Byte

        <VBFixedString(20)> Public op_name_ As String     'name:
        Public dupe_ As Byte
        Public b03_ As Byte
        <VBFixedString(50)> Public rmks_ As String            'remarks:
        Public b04_ As Byte
        Public b05_ As Byte

    End Structure

    'cwt_finalsサブルーチンで使用

    Public Structure InType4       'cwt_finalsファイル用の構造     pts_ mult_ はワイルドカード
        ''' <summary>
        ''' Each per-band points byte is followed by a one-byte field. The SSB entries come first,
        ''' then CW, each in the same band order as Form1's band_code table from 1.9M to 136K.
        ''' Thirty 20-character operator names follow.
        ''' </summary>
        Public mode As Byte
        Public t01 As Byte
        Public s001 As Byte
        Public t02 As Byte
        Public dupe As Byte
        Public t03 As Byte
        Public freq As Byte
        Public t04 As Byte
        Public multi As Byte
        Public t05 As Byte
        Public twice As Byte
        Public t06 As Byte
        Public pts_ssb_19 As Byte
        Public s01 As Byte
        Public pts_ssb_35 As Byte
        Public s02 As Byte
        Public pts_ssb_7 As Byte
        Public s03 As Byte
        Public pts_ssb_10 As Byte
        Public s23 As Byte
        Public pts_ssb_14 As Byte
        Public s04 As Byte
        Public pts_ssb_18 As Byte
        Public s05 As Byte
        Public pts_ssb_21 As Byte
        Public s06 As Byte
        Public pts_ssb_24 As Byte
        Public s07 As Byte
        Public pts_ssb_28 As Byte
        Public s08 As Byte
        Public pts_ssb_50 As Byte
        Public s09 As Byte
        Public pts_ssb_144 As Byte
        Public s10 As Byte
        Public pts_ssb_430 As Byte
        Public s11 As Byte
        Public pts_ssb_1200 As Byte
        Public s12 As Byte
        Public pts_ssb_2400 As Byte
        Public s13 As Byte
        Public pts_ssb_5600 As Byte
        Public s14 As Byte
        Public pts_ssb_10G As Byte
        Public s15 As Byte
        Public pts_ssb_24G As Byte
        Public s16 As Byte
        Public pts_ssb_47G As Byte
        Public s17 As Byte
        Public pts_ssb_75G As Byte
        Public s18 As Byte
        Public pts_ssb_77G As Byte
        Public s19 As Byte
        Public pts_ssb_135G As Byte
        Public s20 As Byte
        Public pts_ssb_248G As Byte
        Public s21 As Byte
        Public pts_ssb_136K As Byte
        Public s22 As Byte
        'cw
        Public pts_cw_19 As Byte
        Public c01 As Byte
        Public pts_cw_35 As Byte
        Public c02 As Byte
        Public pts_cw_7 As Byte
        Public c03 As Byte
        Public pts_cw_10 As Byte
        Public c23 As Byte
        Public pts_cw_14 As Byte
        Public c04 As Byte
        Public pts_cw_18 As Byte
        Public c05 As Byte
        Public pts_cw_21 As Byte
        Public c06 As Byte
        Public pts_cw_24 As Byte
        Public c07 As Byte
        Public pts_cw_28 As Byte
        Public c08 As Byte
        Public pts_cw_50 As Byte
        Public c09 As Byte
        Public pts_cw_144 As Byte
        Public c10 As Byte
        Public pts_cw_430 As Byte
        Public c11 As Byte
        Public pts_cw_1200 As Byte
        Public c12 As Byte
        Public pts_cw_2400 As Byte
        Public c13 As Byte
        Public pts_cw_5600 As Byte
        Public c14 As Byte
        Public pts_cw_10G As Byte
        Public c15 As Byte
        Public pts_cw_24G As Byte
        Public c16 As Byte
        Public pts_cw_47G As Byte
        Public c17 As Byte
        Public pts_cw_75G As Byte
        Public c18 As Byte
        Public pts_cw_77G As Byte
        Public c19 As Byte
        Public pts_cw_135G As Byte
        Public c20 As Byte
        Public pts_cw_248G As Byte
        Public c21 As Byte
        Public pts_cw_136K As Byte
        Public c22 As Byte

        <VBFixedString(20)> Public op_name_1 As String
        <VBFixedString(20)> Public op_name_2 As String
        <VBFixedString(20)> Public op_name_3 As String
        <VBFixedString(20)> Public op_name_4 As String
        <VBFixedString(20)> Public op_name_5 As String
        <VBFixedString(20)> Public op_name_6 As String
        <VBFixedString(20)> Public op_name_7 As String
        <VBFixedString(20)> Public op_name_8 As String
        <VBFixedString(20)> Public op_name_9 As String
        <VBFixedString(20)> Public op_name_10 As String
        <VBFixedString(20)> Public op_name_11 As String
        <VBFixedString(20)> Public op_name_12 As String
        <VBFixedString(20)> Public op_name_13 As String
        <VBFixedString(20)> Public op_name_14 As String
        <VBFixedString(20)> Public op_name_15 As String
        <VBFixedString(20)> Public op_name_16 As String
        <VBFixedString(20)> Public op_name_17 As String
        <VBFixedString(20)> Public op_name_18 As String
        <VBFixedString(20)> Public op_name_19 As String
        <VBFixedString(20)> Public op_name_20 As String
        <VBFixedString(20)> Public op_name_21 As String
        <VBFixedString(20)> Public op_name_22 As String
        <VBFixedString(20)> Public op_name_23 As String
        <VBFixedString(20)> Public op_name_24 As String
        <VBFixedString(20)> Public op_name_25 As String
        <VBFixedString(20)> Public op_name_26 As String
        <VBFixedString(20)> Public op_name_27 As String
        <VBFixedString(20)> Public op_name_28 As String
        <VBFixedString(20)> Public op_name_29 As String
        <VBFixedString(20)> Public op_name_30 As String
    End Structure

    'iniファイル書き込み
    Public Sub ini_write()
        ' Both values go into the section named ctestwin2zlog.ini inside the ini file in the
        ' startup folder.
        PutIni("ctestwin2zlog.ini", "ctestwin2zlog_in_name", ctestwin2zlog_in_name, strPath & "ctestwin2zlog.ini")
        PutIni("ctestwin2zlog.ini", "qso_su_str", qso_su_str, strPath & "ctestwin2zlog.ini")
    End Sub

    'iniファイル　読み込み
    Public Sub ini_read()
        ' An absent key returns the empty default, which Form1 then reports as a missing input
        ' file.
        ctestwin2zlog_in_name = GetIni("ctestwin2zlog.ini", "ctestwin2zlog_in_name", "", strPath & "ctestwin2zlog.ini")
    End Sub

    'iniファイルを開く関数

    Public Function GetIni(ByVal ApName As String, ByVal KeyName As String, ByVal Defaults As String, ByVal Filename As String) As String

        Dim sTmp As String
        ' The API writes into this 255-character buffer and ends the value with a null; Len passes
        ' its capacity.
        sTmp = Space(255)
        Call GetPrivateProfileString(ApName, KeyName, Defaults, sTmp, Len(sTmp), Filename)
        ' Everything from the first null on is dropped, so a 5-character value comes back as just
        ' those 5 characters.
        GetIni = VB.Left(sTmp, InStr(sTmp, vbNullChar) - 1)

    End Function

    'iniファイル　書込関数

    Public Sub PutIni(ByVal ApName As String, ByVal KeyName As String, ByVal Param As String, ByVal Filename As String)
        ' The Windows call creates the file, section or key if needed; its return value is
        ' ignored.
        Call WritePrivateProfileString(ApName, KeyName, Param, Filename)

    End Sub

#End Region

    '***************************
    '*        サブルーチン      *
    '***************************


    Public Function fNullCut(ByRef myString As String) As String

        Dim myPos As Integer

        ' InStr gives the 1-based position of the first null, so Left keeps the characters before
        ' it; "AB" followed by nulls returns "AB", and a string without a null is returned whole.
        myPos = InStr(myString, vbNullChar)

        If myPos > 0 Then
            fNullCut = VB.Left(myString, myPos - 1)
        Else
            fNullCut = myString
        End If

    End Function

End Module
