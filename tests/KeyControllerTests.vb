' Every key file here is one that the check refuses.
Public Class KeyControllerTests
    ''' <summary>
    ''' A fresh temporary folder for each class instance; xUnit builds a new instance for every
    ''' test, so each test searches only its own key files.
    ''' </summary>
    Private ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName

    'key file of 200-character lines: company, contract code, ..., key type, password, key string, options
    Private Function WriteKey(ByVal name As String, ByVal firstLine As String, ByVal lineCount As Integer) As String
        ' Eight lines in order; the last is twenty zeros then a 6, which puts the 6 at column 21.
        Dim lines() As String = {firstLine, "CONTRACT42", "Test Company", "", "000000FULL", "RRRRRRRRRR", "abcdefg", "0000000000" & "0" & "000000000" & "6"}
        Dim keyFile As String = Path.Combine(Folder, name)
        ' Lines are padded to 200 characters and joined without line breaks, so eight lines make
        ' 1600 bytes and seven make 1400; a lineCount below 8 drops lines from the end.
        File.WriteAllText(keyFile, String.Concat(lines.Take(lineCount).Select(Function(line) line.PadRight(200))))
        Return keyFile
    End Function

    <Fact>
    Public Sub ClientCheckReadsTheKeyFileFoundInTheFolderAndRefusesIt()
        WriteKey("Test.Key", "Test Company", 8)
        Dim controller As New KeyController(BoardApplicationEnum.Client, Folder)
        Assert.Equal(LicenseEnum.Deny, controller.License)
        Assert.Equal(LicenseModeEnum.StandAlone, controller.LicenseMode)
        Assert.True(controller.RDBenabled) 'a 6 at column 21 of the eighth line
        Assert.False(controller.MDBenabled)
        Assert.Equal("[engine: rdb]", controller.KeyMessageEngine)
    End Sub

    <Fact>
    Public Sub MasterCheckRefusesTheKeyAndA64BitProcessGets6001()
        WriteKey("Test.Key", "Test Company", 8)
        Dim controller As New KeyController(BoardApplicationEnum.Master, Folder)
        Assert.False(controller.KeyMasterFileOK)
        Assert.Equal(LicenseEnum.Deny, controller.License)
        Assert.True(controller.RDBenabled)
        ' IntPtr.Size is 8 in a 64-bit process, which expects 6001, and 4 in a 32-bit one, which
        ' expects 6002.
        Assert.Equal(If(IntPtr.Size > 4, 6001, 6002), controller.GetKeyErrorMessage)
    End Sub

    <Fact>
    Public Sub ErrorIs6002WhenNoKeyFileIsFoundInTheProgramFolder()
        ' The parameterless constructor looks in the running program's folder, and this test
        ' expects no key file there.
        Dim controller As New KeyController()
        Assert.Equal(6002, controller.GetKeyErrorMessage)
        Assert.Equal(LicenseEnum.Deny, controller.License)
    End Sub

    <Fact>
    Public Sub PropertiesReportTheClientCheck()
        WriteKey("Test.Key", "Test Company", 8)
        Dim properties = New KeyController(BoardApplicationEnum.Client, Folder).GetKeyProperties()
        ' The expected name joins the folder with a backslash, whatever separator Path.Combine
        ' uses on this platform.
        Assert.Equal(Folder & "\Test.Key", properties("KeyFileName"))
        Assert.Equal("Deny", properties("License"))
        Assert.Equal("StandAlone", properties("LicenseMode"))
        Assert.Equal("True", properties("RDBenabled"))
        Assert.False(properties.ContainsKey("KeyFileExists"))
    End Sub

    <Fact>
    Public Sub FolderSearchPassesOverAKeyFileOf100BytesOrLess()
        ' Exactly 100 bytes, the largest size the search passes over.
        File.WriteAllText(Path.Combine(Folder, "Tiny.Key"), New String("x"c, 100))
        Dim controller As New KeyController(BoardApplicationEnum.Client, Folder)
        Assert.Equal("", controller.GetKeyProperties()("KeyFileName"))
        Assert.False(controller.RDBenabled)
        Assert.Equal(6002, controller.GetKeyErrorMessage)
    End Sub

    <Fact>
    Public Sub NamedKeyFileOf1400BytesEnablesMdbAndRdbForOrenburg()
        ' Seven lines make 1400 bytes, and the path names the file itself rather than a folder.
        Dim keyFile As String = WriteKey("named.key", "Orenburg Test Company", 7)
        Dim controller As New KeyController(BoardApplicationEnum.Client, keyFile)
        Assert.Equal(keyFile, controller.GetKeyProperties()("KeyFileName"))
        Assert.Equal("[engine: mdb+rdb]", controller.KeyMessageEngine)
        Assert.Equal(LicenseEnum.Deny, controller.License)
    End Sub

    <Fact>
    Public Sub ServerCheckWithoutKeyFileIsTheMasterCheck()
        ' Nothing is written, so the folder holds no key file.
        Dim controller As New KeyController(BoardApplicationEnum.Server, Folder)
        Assert.False(controller.KeyMasterFileOK)
        Assert.Equal(LicenseEnum.Deny, controller.License)
        Assert.Equal(If(IntPtr.Size > 4, 6001, 6002), controller.GetKeyErrorMessage)
    End Sub

    'SlaveCTRL.set beside the calling program: the shipped one passes the contract, one that lists it refuses, none refuses
    <Fact>
    Public Sub ExampleProgramChecksTheContractFileBesideIt()
        Dim keyFile As String = WriteKey("Test.Key", "Test Company", 8)
        Dim program As String = Directory.CreateDirectory(Path.Combine(Folder, "program")).FullName
        ' Copies the example, the library, System.Management.dll and the shipped SlaveCTRL.set
        ' from the test output folder into a folder of their own.
        For Each name As String In {"KeyFileControllerExample.exe", "KeyFileController.dll", "System.Management.dll", "SlaveCTRL.set"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name), Path.Combine(program, name))
        Next
        Assert.Contains("GetKeyErrorMessage: 6002", RunExample(program, keyFile))
        ' Character codes of the contract code from the key's second line plus CRLF, twelve in
        ' all.
        Dim codes = ("CONTRACT42" & vbCrLf).Select(Function(c) AscW(c)).ToArray()
        Using writer As New BinaryWriter(File.Create(Path.Combine(program, "SlaveCTRL.set")))
            ' The header is three integers: 115, the file length of 12 header bytes plus 4 per
            ' character (60 here), and the sum of the codes; each character then follows as its
            ' code plus 115.
            writer.Write(115) : writer.Write(12 + 4 * codes.Length) : writer.Write(codes.Sum())
            For Each code As Integer In codes.Reverse() 'last character first
                writer.Write(code + 115)
            Next
        End Using
        Assert.Contains("GetKeyErrorMessage: 6004", RunExample(program, keyFile))
        File.Delete(Path.Combine(program, "SlaveCTRL.set"))
        ' After the delete, the check finds no contract file.
        Assert.Contains("GetKeyErrorMessage: 6003", RunExample(program, keyFile))
    End Sub

    Private Function RunExample(ByVal program As String, ByVal keyFile As String) As String
        ' Runs the example under mono with the Client argument, quoting both paths in case they
        ' hold spaces.
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(program, "KeyFileControllerExample.exe") & """ Client """ & keyFile & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        Using run As Process = Process.Start(start)
            ' Reading all output before WaitForExit stops a full output pipe from blocking the
            ' child while the test waits for it to exit.
            Dim output As String = run.StandardOutput.ReadToEnd()
            run.WaitForExit()
            Return output
        End Using
    End Function
End Class
