''' <summary>
''' Runs ctestwin2zlog.exe as the README starts it, with the kernel32 stand-in preloaded, on an
''' ini written beside the .exe in this test's output folder.
''' </summary>
Public Class ConversionTests
    ''' <summary>
    ''' The program and its ini are looked up in the test's own output folder, so Run and both tests
    ''' share this path.
    ''' </summary>
    Private ReadOnly ExeFolder As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' Every test writes or deletes this one ini beside the .exe, so each test sets it up before
    ''' calling Run.
    ''' </summary>
    Private ReadOnly IniName As String = Path.Combine(ExeFolder, "ctestwin2zlog.ini")
    ''' <summary>
    ''' A new, empty folder under the temp path holds the test's input and output, so that
    ''' MissingIniOrInputWritesNothing can check that the program wrote nothing into it.
    ''' </summary>
    Private ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    ''' <summary>
    ''' An .LG8 file: a 16-byte header whose first two bytes are the little-endian contact count,
    ''' then a 170-byte record a contact in the layout of Module1.InType3. A contact is
    ''' {callsign, UR number, my number, mode, band, seconds since 1970, op name, remarks}.
    ''' </summary>
    Private Shared Function Lg8(ParamArray contacts As Object()()) As Byte()
        ' Pads with NUL characters up to the field width, one ASCII byte per character; text
        ' longer than the width is not cut and would push every later field along.
        Dim fixedString = Function(text As String, width As Integer) Encoding.ASCII.GetBytes(text.PadRight(width, vbNullChar))
        ' The count is written as a 2-byte Short, little-endian on a little-endian machine; then
        ' 14 zero bytes complete the 16-byte header.
        Dim bytes As New List(Of Byte)(BitConverter.GetBytes(CShort(contacts.Length)))
        bytes.AddRange(New Byte(13) {})
        For Each contact In contacts
            bytes.AddRange(fixedString(contact(0), 20))
            bytes.AddRange(fixedString(contact(1), 30))
            bytes.AddRange(fixedString(contact(2), 30))
            ' Mode and band each take one byte, followed by a zero byte; the Integer values are
            ' narrowed to Byte, so each must be 0–255.
            bytes.AddRange(New Byte() {contact(3), 0, contact(4), 0, 0, 0, 0, 0})
            bytes.AddRange(BitConverter.GetBytes(CInt(contact(5))))
            bytes.AddRange(New Byte(3) {})
            bytes.AddRange(fixedString(contact(6), 20))
            bytes.AddRange(New Byte(1) {})
            bytes.AddRange(fixedString(contact(7), 50))
            ' The record adds up to 20+30+30+8+4+4+20+2+50+2 = 170 bytes.
            bytes.AddRange(New Byte(1) {})
        Next
        Return bytes.ToArray()
    End Function

    ''' <summary>
    ''' Starts the program and presses Return until it exits, which closes a message box.
    ''' </summary>
    Private Function Run() As Integer
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(ExeFolder, "ctestwin2zlog.exe") & """") With {.UseShellExecute = False, .WorkingDirectory = ExeFolder}
        ' MONO_IOMAP=all lets Mono match file names without regard to case, which the test.Lg8
        ' case depends on.
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        ' A fixed locale and time zone make the times in the output the same on every machine.
        start.EnvironmentVariables("LANG") = "ja_JP.UTF-8"
        start.EnvironmentVariables("TZ") = "Asia/Tokyo"
        ' The library is found four folders above the output folder, in stubs.
        start.EnvironmentVariables("LD_PRELOAD") = Path.GetFullPath(Path.Combine(ExeFolder, "..", "..", "..", "..", "stubs", "libkernel32.so"))
        Using program = Process.Start(start)
            ' Waits up to 30 × 2 seconds, sending Return after each wait that ends without the
            ' program exiting; -1 after the kill makes the exit-code assertion fail.
            For tries = 1 To 30
                If program.WaitForExit(2000) Then Return program.ExitCode
                Process.Start("xdotool", "key Return").WaitForExit()
            Next
            program.Kill()
            Return -1
        End Using
    End Function

    <Theory>
    <InlineData("test.LG8")>
    <InlineData("test.Lg8")>
    Public Sub ConvertsLogToAllFileAndWritesCount(inputName As String)
        Dim input = Path.Combine(Folder, inputName)
        File.WriteAllBytes(input, Lg8(
            {"JA1ABC", "599100", "599013", 0, 2, 1591013100, "", "7.025MHz"},
            {"JR2XYZ", "5910", "5913", 2, 4, 1591016700, "TARO", "JA3AAA 14.200MHz"},
            {"JH4QRP", "599045", "599013", 0, 15, 1591020360, "HANAKO", ""},
            {"JA5NEW", "599001", "599", 0, 9, 1591020420, "", ""}))
        ' The ini names the input by its full path, and the program writes its .all file next to
        ' that input.
        File.WriteAllText(IniName, "[ctestwin2zlog.ini]" & vbLf & "ctestwin2zlog_in_name=" & input & vbLf)

        Assert.Equal(0, Run())

        ' Lines end in CRLF, and the final empty string makes the file end with one.
        Assert.Equal(String.Join(vbCrLf,
            "zLog for Windows  Time=UTC   from ctestwin2zlog.exe  ver: 0.04   @EVVOTEC",
            "2020/06/01 12:05 JA1ABC       599 100     599 013     -     -     7    CW   1   (7025)",
            "2020/06/01 13:05 JR2XYZ       59  10      59  13      -     -     14   SSB  1   JA3AAA %%TARO%%  (14200)",
            "2020/06/01 14:06 JH4QRP       599 045     599 013     -     -     10GHzCW   1   %%HANAKO%%",
            "2020/06/01 14:07 JA5NEW       599 001     599         -     -     50   CW   1  ",
            ""), File.ReadAllText(Path.Combine(Folder, "test_ctestwin2zlog.all")))
        Dim ini = File.ReadAllText(IniName)
        Assert.Contains("ctestwin2zlog_in_name=" & input, ini)
        ' The program writes the contact count back into the ini: 4 here, one per record.
        Assert.Contains("qso_su_str=4", ini)
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub MissingIniOrInputWritesNothing(iniPresent As Boolean)
        ' The ini is deleted first, so that no earlier test's ini is left when iniPresent is
        ' False.
        File.Delete(IniName)
        If iniPresent Then File.WriteAllText(IniName, "[ctestwin2zlog.ini]" & vbLf & "ctestwin2zlog_in_name=" & Path.Combine(Folder, "none.LG8") & vbLf)

        Assert.Equal(0, Run())

        ' The named input is never created, so the folder stays empty only if the program makes no
        ' output file.
        Assert.Empty(Directory.GetFiles(Folder))
        Assert.Equal(iniPresent, File.Exists(IniName))
        If iniPresent Then Assert.DoesNotContain("qso_su_str", File.ReadAllText(IniName))
    End Sub
End Class
