Imports System.Runtime.InteropServices
Imports System.Management
Imports System.IO
Imports System.Reflection

''' <summary>
''' Works out the licence state of the running program from a key file on disk during construction,
''' and exposes it through public fields, GetKeyErrorMessage and GetKeyProperties. The constructor
''' picks a client or a master path from the first letter of the application enum name: the client
''' path runs ChiaveInt, the master path runs KeyCheckMaster and then CMSusersSet, and both reach
''' ChiaveIntSW. ChiaveIntSW reads the key file as fixed 200-character lines and checks a contract
''' file next to the entry assembly. It also consults an uninstall record in the system directory,
''' compares the drive's volume serial with the number KeySerNumGet recovers from the file, and
''' rebuilds the expected key string with KeyConv before it sets the feature flags. The key path
''' fields, ChiaveHL and KeyMessageErr are shared by these steps, so GetKeyFileName has to run
''' before any read and CompleteMessages comes last.
''' </summary>
<Serializable()> _
Public Class KeyController

    ''' <summary>
    ''' Filled by CompleteMessages from what the key file verification produced; these stay empty
    ''' when verification never reaches that point.
    ''' </summary>
    Public KeyMessageCompany As String = String.Empty
    Public KeyMessageLicense As String = String.Empty
    Public KeyMessageEngine As String = String.Empty
    ''' <summary>
    ''' Error code set along the way: 6001 for a 64-bit process without the 64-bit option, 6003/6004
    ''' from the contract check, 6005 from the uninstall record, 6006 for an expired trial; 0 means
    ''' nothing was recorded.
    ''' </summary>
    Public KeyMessageErr As Integer = 0
    ''' <summary>
    ''' Both engine flags are written through ByRef parameters of ChiaveIntSW; the client path
    ''' starts MDB as True before the file is read.
    ''' </summary>
    Public MDBenabled As Boolean 'reports
    Public RDBenabled As Boolean 'reports
    ''' <summary>
    ''' Written through the TryBuy parameter of ChiaveIntSW and ChiaveCheckDate; it also decides the
    ''' default of every optional feature flag when the key file carries no option block.
    ''' </summary>
    Public TryBuyLicense As Boolean
    ''' <summary>
    ''' Set only on the master path: -1 when the licence counts concurrent users or the free-user
    ''' marker was found, otherwise the CMS users plus the web users.
    ''' </summary>
    Public UserNrTot As Integer
    ''' <summary>
    ''' True when the web user count read from the key file equals 12345; that count is then
    ''' replaced by 10000.
    ''' </summary>
    Public UserNrFree As Boolean
    Public License As LicenseEnum
    Public LicenseMode As LicenseModeEnum
    Public IsAnnual As Boolean
    ''' <summary>
    ''' Days left in a trial window, computed by ChiaveCheckDate as window end minus the effective
    ''' current day.
    ''' </summary>
    Public TryDays As Integer
    'NamedUsers
    Public CMSusersNr As Int64 'cms
    ''' <summary>
    ''' Web user count on the master path, taken from the wEclients output of ChiaveIntSW and
    ''' possibly reset to 0 or 10000 by KeyCheckMaster.
    ''' </summary>
    Public WEBusersNr As Int64 'web
    ''' <summary>
    ''' Five 5-digit counts cut in order from the 25-character contemporary field by CMSusersSet.
    ''' </summary>
    Public CMSfullNr As Int64 'cms
    Public CMSuserNr As Int64 'cms
    Public CMSlitpNr As Int64 'cms
    Public CMSliteNr As Int64 'cms
    Public CMSofficeNr As Int64 'cms
    'Mobile
    Public MobileUsersNr As Int64
    'ClientLicense
    Public MSOfficeForAll As Boolean
    ''' <summary>
    ''' Optional features, set only after the rebuilt key string matches the one stored in the file;
    ''' until then they keep their default False.
    ''' </summary>
    Public CPU64B As Boolean
    Public WebServices As Boolean
    Public Broadcast As Boolean
    Public SAPconnector As Boolean
    Public MobileForAll As Boolean
    Public BEAM As Boolean
    Public Clustering As Boolean
    Public AnalyticalFunctions As Boolean
    'KEY
    Public KeyMasterFileOK As Boolean
    ''' <summary>
    ''' True only when the product name equals the fixed test name; ContractCodeOK then passes at
    ''' once without reading the contract file.
    ''' </summary>
    Private IsMyComputer As Boolean
    ''' <summary>
    ''' First letter of the application enum name: "C" selects the client path, "M" and "S" the
    ''' master path; other letters leave licence and mode unset.
    ''' </summary>
    Private BOARD_CMS As String = "C"
    ''' <summary>
    ''' Licence code from verification; the client path maps 0/100/200/210/310 to licences, and any
    ''' negative value makes GetKeyErrorMessage report 6002 when no other error was recorded.
    ''' </summary>
    Private ChiaveHL As Short 'returnValue
    Private ChiaveAwake As Boolean
    Private ChiaveAwakedAt As Single
    Private ChiaveSWkey As Boolean
    Private HLTypeNr As Integer
    ''' <summary>
    ''' Directory searched for the key file; the constructor fills it from the argument or the
    ''' application directory.
    ''' </summary>
    Private KeyFilePath As String
    ''' <summary>
    ''' Full key file path; empty until GetKeyFileName finds a match or the caller passed a .key
    ''' path.
    ''' </summary>
    Private KeyFileName As String
    Private KeyFileExists As Boolean
    Private wTipoInt As Short
    'OLAPHL
    Private Const K_B As String = "JzrTNGtqwp"
    Private Const K_C As String = "rUihvWdsPa"
    Private Const K_D As String = "RygBhWaNbY"
    'Uninstall
    '''<summary>Unistall file existence name</summary>
    Private Const UninstallFileName As String = "IC32.Flt"
    ''' <summary>
    ''' Concurrent-user mode flag, set by CMSusersSet when the type is not 9 and some CMS users are
    ''' present.
    ''' </summary>
    Private CMScu As Boolean
    ''' <summary>
    ''' Allows a master key whose contemporary field is all zeros, when verification returned 0, the
    ''' type is 4, 8 or 9, and an engine is enabled.
    ''' </summary>
    Private AllZeroOK As Boolean

    ''' <summary>
    ''' All key checking happens here; callers read the public fields afterwards, and nothing
    ''' re-runs the check later.
    ''' </summary>
    Public Sub New(Optional ByVal BoardApplication As BoardApplicationEnum = BoardApplicationEnum.Client, Optional ByVal KeyPath As String = "")
        IsMyComputer = (My.Application.Info.ProductName = "BoardServerTest")
        ' An empty path searches the application directory, a path ending in ".key" (any case) is
        ' used as the key file itself, and anything else is taken as a directory to search.
        If KeyPath = String.Empty Then
            KeyFilePath = My.Application.Info.DirectoryPath
            KeyFileName = String.Empty
        ElseIf Right(LCase(KeyPath), 4) = ".key" Then
            KeyFileName = KeyPath
            KeyFilePath = Path.GetDirectoryName(KeyPath)
        Else
            KeyFilePath = KeyPath
            KeyFileName = String.Empty
        End If
        ' Only the first letter of the enum name matters, e.g. a name starting with "Server"
        ' selects the same path as one starting with "Master".
        BOARD_CMS = Left(UCase(BoardApplication.ToString()), 1)
        Select Case BOARD_CMS
            Case "C"
                KeyCheckClient()
                LicenseMode = LicenseModeEnum.StandAlone
                ' ChiaveInt returns -7 on every unverified path, so that and any code not listed
                ' here fall to Deny.
                Select Case ChiaveHL
                    Case 0
                        License = LicenseEnum.Full
                    Case 100
                        License = LicenseEnum.User
                    Case 200
                        License = LicenseEnum.Lite
                    Case 210
                        License = LicenseEnum.LitePlus
                    Case 310
                        License = LicenseEnum.Mobile
                    Case Else
                        License = LicenseEnum.Deny
                End Select
            Case "M", "S"
                KeyCheckMaster()
                ' LicenseMode is set only when the file is accepted; a rejected master file leaves
                ' it at its default value.
                If KeyMasterFileOK Then
                    If CMScu Then
                        LicenseMode = LicenseModeEnum.ContemporaryUsers
                    Else
                        LicenseMode = LicenseModeEnum.NamedUsers
                    End If
                    License = LicenseEnum.Master
                Else
                    License = LicenseEnum.Deny
                End If
                ' A process with pointer size above 4 bytes (64-bit) needs the CPU64B option from
                ' the key file; otherwise error 6001 is recorded, but the licence is left as it
                ' is.
                If Not CPU64B And IntPtr.Size > 4 Then
                    KeyMessageErr = 6001
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Reports KeyMessageErr, except that a negative ChiaveHL with no recorded error is reported as
    ''' 6002.
    ''' </summary>
    Public ReadOnly Property GetKeyErrorMessage As Integer
        Get
            If (KeyMessageErr = 0) And (ChiaveHL < 0) Then
                GetKeyErrorMessage = 6002
            Else
                GetKeyErrorMessage = KeyMessageErr
            End If
        End Get
    End Property

    ''' <summary>
    ''' The engine and try-buy tests read the class fields, while TryDays and IsAnnual come from the
    ''' parameters; every caller passes the matching fields, so both agree. KeyMessageEngine stays
    ''' unchanged when neither engine is on, and an annual trial shows its remaining days only when
    ''' fewer than 90 are left.
    ''' </summary>
    Private Sub CompleteMessages(ByVal wCompany As String, ByVal wTipoInt As Short, ByVal MDBon As Boolean, ByVal RDBon As Boolean, _
                                    ByVal TryBuy As Boolean, ByVal TryDays As Integer, ByVal IsAnnual As Boolean)
        'completa stringhe di messaggio per chiave
        KeyMessageCompany = wCompany
        If MDBenabled And RDBenabled Then
            KeyMessageEngine = "[engine: mdb+rdb]"
        ElseIf MDBenabled Then
            KeyMessageEngine = "[engine: mdb]"
        ElseIf RDBenabled Then
            KeyMessageEngine = "[engine: rdb]"
        End If
        If TryBuyLicense Then
            If IsAnnual Then
                If TryDays < 90 Then
                    KeyMessageLicense = "Temporary License  " & "[" & TryDays & " Days Remaining]"
                End If
            Else
                KeyMessageLicense = "Temporary License  " & "[" & TryDays & " Days Remaining]"
            End If
        End If
    End Sub

#Region "Check KEY"
    ''' <summary>
    ''' Client path: ChiaveInt fills the message and engine fields through ByRef arguments, then
    ''' CompleteMessages turns them into text.
    ''' </summary>
    Private Sub KeyCheckClient()
        'VERIFICA CHIAVE HARDlock
        ChiaveHL = ChiaveInt(KeyMessageCompany, wTipoInt, _
                             MDBenabled, RDBenabled, TryBuyLicense, TryDays, _
                             IsAnnual)
        CompleteMessages(KeyMessageCompany, wTipoInt, MDBenabled, RDBenabled, _
                        TryBuyLicense, TryDays, IsAnnual)
    End Sub
    ''' <summary>
    ''' Master path. With Resume Next, any runtime error in the steps below skips to the next
    ''' statement instead of aborting, so the fields keep whatever was set before the failure.
    ''' </summary>
    Private Sub KeyCheckMaster()
        'VERIFICA file chiave server
        On Error Resume Next
        ' Resets the outputs first, so that a missing or short key file leaves a denied, zero-user
        ' state.
        KeyMasterFileOK = False
        Dim Company2OK As Boolean
        Dim CUpath As String
        Dim PrevSerial As String
        Dim serialnum As Integer = 0
        MDBenabled = False
        RDBenabled = False
        TryBuyLicense = False
        UserNrFree = False
        UserNrTot = 0

        ' Starts at -7 and goes to ChiaveIntSW as its ByRef wkey; it stays -7 unless the file
        ' verifies and the type maps to a licence code.
        Dim k02_NoFile As Int16 = -7
        If KeyFilePath = String.Empty Then
            KeyFilePath = My.Application.Info.DirectoryPath
        End If
        GetKeyFileName()
        If Not KeyFileExists Then
            ChiaveHL = k02_NoFile
            KeyMasterFileOK = False
            Exit Sub
        End If
        ChiaveSWkey = True
        'legge file chiave server
        If FileLen(KeyFileName) >= 14 * 100 Then
            ChiaveIntSW(k02_NoFile, Company2OK, KeyMessageCompany, False, PrevSerial, CUpath, serialnum, wTipoInt, MDBenabled, RDBenabled, TryBuyLicense, TryDays, IsAnnual)
            ' Type 5 makes ChiaveIntSW return 300, which the master path does not accept and
            ' treats like no file.
            If k02_NoFile = 300 Then k02_NoFile = -7
            ChiaveHL = k02_NoFile
            AllZeroOK = (k02_NoFile = 0) And (PrevSerial = "0000000000000000000000000") And (wTipoInt = 4 Or wTipoInt = 8 Or wTipoInt = 9) And
                (MDBenabled Or RDBenabled)
            If Company2OK Then
                WEBusersNr = serialnum
                ' A verified key of type 0 on the master path is converted to type 8 with no web
                ' users, and its install path becomes the key directory.
                If Company2OK And (k02_NoFile = 0) Then
                    If PrevSerial = "" Then PrevSerial = "0000000000000000000000000"
                    If wTipoInt = 0 Then 'se chiave con NOFILE originale
                        wTipoInt = 8
                        WEBusersNr = 0
                        CUpath = KeyFilePath
                    End If
                End If
                ' Type 4 is accepted as code 0 even when verification did not set the code.
                If (wTipoInt = 4) And (k02_NoFile = -7) Then k02_NoFile = 0
                ' A still-unverified server-type key counts as zero users in all fields.
                If k02_NoFile = -7 Then
                    If wTipoInt = 4 Or wTipoInt = 8 Or wTipoInt = 9 Then
                        PrevSerial = "0000000000000000000000000"
                        WEBusersNr = 0
                    End If
                End If
                ' Derives the CMS counts and CMScu from the contemporary field before the user
                ' totals below read them.
                CMSusersSet(PrevSerial, wTipoInt)
                If WEBusersNr = 12345 Then
                    UserNrFree = True
                    WEBusersNr = 10000
                End If
                If CMScu Or UserNrFree Then
                    UserNrTot = -1
                Else
                    UserNrTot = CMSusersNr + WEBusersNr ' serialnum
                End If
            End If
            ' Example: a contemporary field with full 5 and user 3 gives CMSusersNr 8, so the file
            ' is accepted even with WEBusersNr 0.
            KeyMasterFileOK = CMScu Or ((CMSusersNr + WEBusersNr) > 0) Or AllZeroOK
        End If
        CompleteMessages(KeyMessageCompany, wTipoInt, _
                            MDBenabled, RDBenabled, TryBuyLicense, TryDays, IsAnnual)
    End Sub

    ''' <summary>
    ''' Checks the contract file next to the entry assembly and returns 0 to pass, 1 when it is
    ''' missing, 2 when the stored length differs, 3 when the checksum differs, 4 when CurCode
    ''' appears in the decoded list, and 5 when the file version is below ver_rif. Without an entry
    ''' assembly (e.g. a host-loaded library) the check passes.
    ''' </summary>
    Private Function ContractCodeOK(ByRef ver_rif As Integer, CurCode As String) As Short
        'VERIFICA CODICE CONTRATTO
        If IsMyComputer Then
            ContractCodeOK = 0
            Exit Function
        End If
        ContractCodeOK = 1
        If IsNothing(Assembly.GetEntryAssembly()) Then
            ContractCodeOK = 0
            Exit Function
        End If
        Dim Sett_file_dir As String = Path.GetDirectoryName _
            (Assembly.GetEntryAssembly().Location) & "\SlaveCTRL.set"
        If Dir(Sett_file_dir) = "" Then
            ContractCodeOK = 1
            KeyMessageErr = 6003
            Exit Function
        End If
        ContractCodeOK = 0
        Dim Sett_file_hand As Int16 = FreeFile()
        Dim TMP_REC_info As String = ""
        Dim found_code As Integer
        Dim sum_cod As Integer = 0
        Dim start_pos As Int32
        Dim end_pos As Int32
        Dim ver_contract As Integer
        Dim Sett_file_checksum As Integer
        FileOpen(Sett_file_hand, Sett_file_dir, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
        ' File layout: a 4-byte version at offset 1, the file length at 5, a checksum at 9, then
        ' 4-byte codes from 13 to the end.
        FileGet(Sett_file_hand, ver_contract, 1)
        If ver_contract < ver_rif Then
            ContractCodeOK = 5
        Else
            FileGet(Sett_file_hand, Sett_file_checksum, 5)
            If Sett_file_checksum <> LOF(Sett_file_hand) Then
                ContractCodeOK = 2
            Else
                FileGet(Sett_file_hand, start_pos, 9)
                ' The loop variable only counts 4-byte steps; FileGet without a position reads on
                ' from the last read. E.g. a 20-byte file gives two reads, at offsets 13 and 17.
                For end_pos = 13 To LOF(Sett_file_hand) Step 4
                    FileGet(Sett_file_hand, found_code)
                    ' Each code minus the version is a character code. E.g. version 3 with stored
                    ' values 68 and 72 gives 65 and 69, a sum of 134, and the text "EA", because
                    ' each character is put in front.
                    found_code = found_code - ver_contract
                    sum_cod = sum_cod + found_code
                    ' The running sum is wrapped to 0 above 2,000,000,000, so the checksum at
                    ' offset 9 has to be computed with the same wrap.
                    If sum_cod > 2000000000 Then
                        sum_cod = 0
                    End If
                    TMP_REC_info = Chr(found_code) & TMP_REC_info
                Next end_pos
                If sum_cod <> start_pos Then
                    ContractCodeOK = 3
                End If
            End If
        End If

        FileClose(Sett_file_hand)

        If ContractCodeOK = 0 Then
            ' Both sides get a leading line break and are upper-cased, so a match has to cover a
            ' whole entry that ends in a line break or a space; the first entry matches because of
            ' the line break added in front.
            TMP_REC_info = vbCrLf & UCase(TMP_REC_info)
            CurCode = vbCrLf & UCase(CurCode)
            If InStr(TMP_REC_info, CurCode & vbCrLf) > 0 Then
                ContractCodeOK = 4
            ElseIf InStr(TMP_REC_info, CurCode & " ") > 0 Then
                ContractCodeOK = 4
            End If
        End If
        If ContractCodeOK <> 0 Then
            If ContractCodeOK = 4 Then
                KeyMessageErr = 6004
            Else
                KeyMessageErr = 6003
            End If
        End If
    End Function
#End Region

#Region "Uninstall"

    '''<summary>
    ''' Stato di CHKUninstall
    '''<para>1 - File Unistall not present</para>
    '''<para>2 - previous serial number and Current serial number not equal</para>
    '''<para>3 - Uknown serial number 0</para>
    ''' </summary>
    Private Sub KeyUninstallFile(ByRef wExistsFile As Boolean, ByRef wCreateFile As Boolean, ByRef wNewNumber As Integer, Optional ByRef wTipoInt As Short = 0, _
                                 Optional ByRef wCUpath As String = "", Optional ByRef LetItRun As Boolean = False)
        'chkuninstall = 0 se ritorna senza errori

        '   WCreatefile=TRUE Se deve'essere generato un nuovo serial number
        '               (=False: ricarica nella variabile Previous il serial number
        '               associato al Application.Info.DirectoryPath


        ' CHKUninstall component
        ' Note: the Uninstall Procedure MUST be activated ?by the BOARD? process

        Dim PreviousSerial(255) As Double
        ' Each directory slot is filled with 256 spaces before any read, which sets how many
        ' characters FileGet reads for each string.
        Dim PreviousDir(127) As String
        Dim WIniDir As String
        Dim hFile As Int16
        Dim UninstallFileDir As String
        Dim n As Int16
        Dim wDirFound As Int16

        For n = 0 To UBound(PreviousDir)
            PreviousDir(n) = New String(" "c, 256)
        Next n

        ' The record lives in the system directory, so it is shared by every installation on the
        ' machine.
        WIniDir = GetWinDir(True) & "\"
        UninstallFileDir = WIniDir & UninstallFileName

        wNewNumber = 0

        wExistsFile = Not String.IsNullOrEmpty(Dir(UninstallFileDir))
        ' Write mode: server types 4, 8 and 9 record their install path in a directory slot; every
        ' other type bumps a counter kept in serial slot 7 and stores the current day in slot 6.
        If wCreateFile Then 'write a New serial number
            If wExistsFile Then
                hFile = FreeFile()
                FileOpen(hFile, UninstallFileDir, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
                FileGet(hFile, PreviousSerial, -1, False)
                FileGet(hFile, PreviousDir, -1, False)
                FileClose(hFile)
            End If
            If (wTipoInt = 4) Or (wTipoInt = 8) Or (wTipoInt = 9) Then
                wDirFound = -1
                ' Path comparison is trimmed and case-insensitive on both sides.
                For n = 0 To UBound(PreviousDir)
                    If Trim(LCase(wCUpath)) = Trim(LCase(PreviousDir(n))) Then
                        wDirFound = n
                        Exit For
                    End If
                Next n
                ' When the path is not yet listed and registration is wanted, the first blank slot
                ' is taken; if none is blank, slot 0 is overwritten.
                If (wDirFound = -1) And (LetItRun = False) Then
                    For n = 0 To UBound(PreviousDir)
                        If Trim(PreviousDir(n)) = "" Then
                            wDirFound = n
                            Exit For
                        End If
                    Next n
                End If
                If LetItRun Then
                    ' LetItRun clears the matching slot back to spaces instead of registering the
                    ' path.
                    If wDirFound > -1 Then PreviousDir(wDirFound) = New String(" "c, 256)
                Else
                    If wDirFound = -1 Then wDirFound = 0
                    PreviousDir(wDirFound) = Trim(wCUpath)
                    'RicercaSerialNumber prende comunque il primo [0]
                End If
                wNewNumber = 0
            Else
                ' Example: slot 7 holding 2 becomes 3, and 3 is returned as the new number.
                PreviousSerial(6) = CLng(Now.ToOADate)
                PreviousSerial(7) = PreviousSerial(7) + 1
                wNewNumber = PreviousSerial(7)
            End If
            hFile = FreeFile()
            FileOpen(hFile, UninstallFileDir, OpenMode.Binary, OpenAccess.Write, OpenShare.Shared)
            FilePut(hFile, PreviousSerial, -1, False)
            FilePut(hFile, PreviousDir, -1, False)
            FileClose(hFile)
        Else 'write previous serial number into PreviousSerialHL
            If wExistsFile Then
                hFile = FreeFile()
                FileOpen(hFile, UninstallFileDir, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
                FileGet(hFile, PreviousSerial, -1, False)
                FileGet(hFile, PreviousDir, -1, False)
                FileClose(hFile)

                If (wTipoInt = 4) Or (wTipoInt = 8) Or (wTipoInt = 9) Then
                    LetItRun = True
                    For n = 0 To UBound(PreviousDir)
                        If Trim(LCase(wCUpath)) = Trim(LCase(PreviousDir(n))) Then
                            LetItRun = False
                            Exit For
                        End If
                    Next n
                    wExistsFile = Not LetItRun
                    wNewNumber = 0
                Else
                    wNewNumber = PreviousSerial(7)
                    wExistsFile = Not (wNewNumber = 0)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Recovers the serial number that KeyConv encoded into wSubmit, by undoing its digit encoding
    ''' and subtracting the same text checksum and weighted index. wContemporary is ByRef, so the
    ''' padding to 25 characters is written back to the caller.
    ''' </summary>
    Private Function KeySerNumGet(ByRef wSubmit As String, ByRef wCompany As String, _
                                  ByRef wTipoStr As String, ByRef wContemporary As String, _
                                  ByRef wCUpath As String, _
                                  MobileUsersNr As Integer) As Integer
        Dim CMSfullNumber As Integer = 0
        Dim CMSlitpNumber As Integer
        Dim CMSliteNumber As Integer
        Dim CMSuser7Number As Integer
        Dim CMScountcred As Integer
        Dim CMSindex As Double
        Dim CMSmobile As Integer
        If Not String.IsNullOrEmpty(Trim(wContemporary)) Then
            ' A 20-character field gets five zeros, so the fifth count reads as 0.
            If Len(Trim(wContemporary)) = 20 Then wContemporary = Trim(wContemporary) & "00000"
            CMSfullNumber = Mid(wContemporary, 1, 5)
            CMSlitpNumber = Mid(wContemporary, 6, 5)
            CMSliteNumber = Mid(wContemporary, 11, 5)
            CMSuser7Number = Mid(wContemporary, 16, 5)
            CMScountcred = Mid(wContemporary, 21, 5)
            CMSmobile = MobileUsersNr
            ' Weighted index over the five counts plus the mobile count; KeyConv computes the same
            ' value, so the two must change together.
            CMSindex = CMSfullNumber * 87 + CMSlitpNumber * 127 + CMSliteNumber * 57 + CMSuser7Number * 37 + CMScountcred * 107 + CMSmobile
        Else
            CMSindex = 0
        End If

        Dim CMSsum As Integer = 0
        Dim CMSindex2 As Double
        Dim ParNr As Int16
        Dim i As Int16
        Dim CMSchar As Short
        Dim CMSstr As String
        Dim ParNrStr As String

        CMSstr = wSubmit
        ParNr = Len(CMSstr)
        ParNrStr = ""
        ' KeyConv writes the digits in reverse, adding an extra letter after each of the last four
        ' digits. The leading Len-8 characters are therefore one digit each, while only every
        ' other one of the last eight is a digit. Putting each digit in front restores the
        ' original order.
        For i = 1 To ParNr - 8
            'verifica secondo quarto parametro
            CMSchar = InStr(K_D, Mid(CMSstr, i, 1)) - 1
            ParNrStr = CMSchar & ParNrStr
        Next i
        For i = ParNr - 8 + 1 To ParNr Step 2
            'verifica primo quarto parametro
            CMSchar = InStr(K_D, Mid(CMSstr, i, 1)) - 1
            ParNrStr = CMSchar & ParNrStr
        Next i
        CMSindex2 = Val(ParNrStr)
        '** KEY verification Check variation
        CMSsum = 0
        ' Checksum of company, type text, the first 20 contemporary characters and the lower-cased
        ' install path, summed as character codes; any change to one of these makes the recovered
        ' serial differ.
        CMSstr = Trim(wCompany) & Trim(wTipoStr) & Trim(Left(wContemporary, 20)) & Trim(LCase(wCUpath))
        ParNr = Len(CMSstr)
        For i = 1 To ParNr
            CMSsum = CMSsum + Asc(Mid(CMSstr, i, 1))
        Next i
        ' Example: encoded value 1734, text sum 500 and index 0 recover 1234.
        CMSsum = CMSindex2 - CMSsum - CMSindex
        KeySerNumGet = CMSsum

    End Function

    Private Function KeyConv(ByVal serialnum As Integer, ByRef wSubmit As String, ByVal wCompany As String, _
                             ByVal wTipoStr As String, ByVal wTipoInt As Short, ByVal wInstall As Short, _
                             ByVal wContemporary As String, ByVal wCUpath As String, _
                             ByRef WebUsers As Integer) As String

        Dim CMSfullNumber As Integer = 0
        Dim CMSlitpNumber As Integer
        Dim CMSliteNumber As Integer
        Dim CMSliteNumberStr As String
        Dim CMSuser7Number As Integer
        Dim CMScountcred As Integer
        Dim CMSindex As Double
        Dim CMSmobile As Integer
        If Not String.IsNullOrEmpty(Trim(wContemporary)) Then
            If Len(Trim(wContemporary)) = 20 Then wContemporary = Trim(wContemporary) & "00000"
            CMSfullNumber = Mid(wContemporary, 1, 5)
            CMSlitpNumber = Mid(wContemporary, 6, 5)
            CMSliteNumber = Mid(wContemporary, 11, 5)
            CMSuser7Number = Mid(wContemporary, 16, 5)
            CMScountcred = Mid(wContemporary, 21, 5)
            ' Reads the MobileUsersNr field rather than a parameter; ChiaveIntSW sets that field
            ' from the key file before calling.
            CMSmobile = MobileUsersNr
            CMSindex = CMSfullNumber * 87 + CMSlitpNumber * 127 + CMSliteNumber * 57 + CMSuser7Number * 37 + CMScountcred * 107 + CMSmobile
        Else
            CMSindex = 0
        End If

        Dim CMSsum As Integer = 0
        Dim ParNrStr As String
        Dim ParNr As Int16
        Dim CMSstr As String
        Dim CMSchar As Short
        Dim CMSChiave As Double
        Dim c As Int16, i As Int16

        Dim CMSnext As Boolean

        Dim CMSlitestr As String

        '** KEY verification preparation
        CMSstr = Trim(wCompany) & Trim(wTipoStr) & Trim(Left(wContemporary, 20)) & Trim(LCase(wCUpath))
        ParNr = Len(CMSstr)
        CMSsum = 0
        For i = 1 To ParNr
            CMSsum = CMSsum + Asc(Mid(CMSstr, i, 1))
        Next i
        ' The same sum and index as in KeySerNumGet, added here, so KeySerNumGet can subtract them
        ' again.
        CMSChiave = serialnum + CMSsum + CMSindex
        c = wTipoInt + 1

        CMSstr = CMSChiave
        ParNr = Len(CMSstr)
        ' Example: value 1734 is walked from its last digit; the digits at positions 1-4 each also
        ' get the letter Chr(65 + digit), so the digit 4 yields its K_D character followed by "E".
        For i = ParNr To 1 Step -1
            ' Note: the numeric value of the fifth character
            ' (here cMSChar) is used to encode also the last Char
            CMSchar = Mid(CMSstr, i, 1)
            ' here are encoded first, second, third, fourth numbers
            ' of the numeric sequence
            ParNrStr = ParNrStr & Mid(K_D, CMSchar + 1, 1)
            ' in the fifth position is put the Char already encoded
            ' using the numeric value of the True fifth position number
            If i < 5 Then ParNrStr = ParNrStr & Chr(65 + CMSchar)
        Next i
        wSubmit = ParNrStr

        ' SerialSW (install code) weights the value by 1420 for all later steps, but the digits
        ' used above are taken before this.
        CMSChiave = CMSChiave + 1420 * wInstall

        ParNrStr = ""
        CMSchar = 0

        ' The digits 3 and 4 each produce a K_C and a K_B character, all others one K_B character;
        ' e.g. "1734" yields five characters from its first two digits and the digit 3... together
        ' six characters in all.
        For i = 1 To ParNr
            CMSchar = Mid(CMSstr, i, 1)
            '>
            ' Note: the numeric value of cmsChar2 is added
            ' to the very first char, in third position
            ' the secod is multiplied by 3
            ' the first is imposed as cMSChar2
            '>
            If (CMSchar > 2) And (CMSchar < 5) Then
                ParNrStr = ParNrStr & Mid(K_C, CMSchar + 1, 1)
                ParNrStr = ParNrStr & Mid(K_B, CMSchar + 1, 1)
            Else
                ParNrStr = ParNrStr & Mid(K_B, CMSchar + 1, 1)
            End If
        Next i

        ' Adds the value modulo 77 as two digits and the third character of the company name.
        ParNrStr = ParNrStr & Format(CMSChiave Mod 77, "00") & Mid(wCompany, 3, 1)
        CMSstr = ParNrStr
        ParNrStr = ""
        ParNr = Len(CMSstr)
        CMSnext = False
        ' Takes characters alternately from the end and the start; e.g. "ABCDE" becomes "EADBC".
        While Len(ParNrStr) < ParNr
            CMSnext = Not CMSnext
            If CMSnext Then
                ParNrStr = ParNrStr & Right(CMSstr, 1)
                CMSstr = Left(CMSstr, Len(CMSstr) - 1)
            Else
                ParNrStr = ParNrStr & Left(CMSstr, 1)
                CMSstr = Right(CMSstr, Len(CMSstr) - 1)
            End If
        End While

        ' Rnd with a negative argument returns the same number for the same argument, so the
        ' prefix depends only on the value mod 5 and not on Randomize; its length is that
        ' remainder plus one.
        Randomize()
        ParNr = CMSChiave Mod 5
        CMSstr = ""
        For i = 1 To ParNr + 1
            CMSstr = CMSstr & Chr(98 + Rnd(-i) * 10)
        Next i
        ParNrStr = CMSstr & ParNrStr
        ' Inserts the K_B character at position wTipoInt + 1 after the first (value mod 7) + 1
        ' characters, which ties the key to the licence type.
        ParNr = CMSChiave Mod 7 + 1
        CMSstr = Mid(K_B, c, 1)
        ParNrStr = Left(ParNrStr, ParNr) & CMSstr & Mid(ParNrStr, ParNr + 1)

        'attachment coding of WEBusers.Secodary
        '** added WWW parameters
        If WebUsers > 0 Then
            CMSlitestr = ""
            CMSliteNumberStr = Format(WebUsers, "00000")
            ' Walks the five-digit web count from its last digit; each non-zero digit d adds the
            ' d-th character of both tables, and zeros add nothing. E.g. 120 adds pairs for 2 and
            ' then 1.
            For i = 5 To 1 Step -1
                If Val(Mid(CMSliteNumberStr, i, 1)) > 0 Then
                    CMSlitestr = CMSlitestr & Mid("GykEsPaYUqb", Val(Mid(CMSliteNumberStr, i, 1)), 1) & Mid("FDfhRhDsGbn", Val(Mid(CMSliteNumberStr, i, 1)), 1)
                End If
            Next i
            ParNrStr = ParNrStr & "|" & CMSlitestr
        End If
        KeyConv = ParNrStr

    End Function
#End Region

#Region "Envirinment Helper"

    ''' <summary>
    ''' An explicit key file name is only checked for existence. Otherwise the first *.Key entry
    ''' that Dir returns in KeyFilePath is used, and a file of 100 bytes or less counts as no key
    ''' file.
    ''' </summary>
    Private Sub GetKeyFileName()
        If KeyFileName <> String.Empty Then
            If File.Exists(KeyFileName) Then
                KeyFileExists = True
            End If
            Exit Sub
        End If
        Dim FileChk As String
        KeyFileName = ""
        KeyFileExists = False
        FileChk = Trim(Dir(KeyFilePath & "\*.Key"))
        If String.IsNullOrEmpty(FileChk) Then Exit Sub
        If FileLen(KeyFilePath & "\" & FileChk) <= 100 Then Exit Sub
        KeyFileName = KeyFilePath & "\" & FileChk
        KeyFileExists = True
    End Sub
    '''<summary> 
    ''' Cercare il nome della stringa casuale da utilizzare prelevando il riferimento 
    ''' al serial number dell'hard disk di sistema
    ''' </summary>
    ''' <remarks>
    ''' Restituisce il serial number del volume di windows
    ''' normalmente è la stringa contenuta in vol C: 
    ''' la funzione esamina il system directory proprio per determinare la presenza del file uninstall
    ''' </remarks>
    Private Function GetSerialNum(Optional ByRef WinVolume As Boolean = False) As Integer
        ' Without WinVolume drive C is queried; with it, the first letter of the Windows
        ' directory, falling back to C when that is blank.
        Dim WindowsDisk As String = "c"
        If WinVolume Then WindowsDisk = GetWinDir(False)
        WindowsDisk = Left(WindowsDisk, 1)
        If Trim(WindowsDisk) = "" Then
            WindowsDisk = "c"
        End If
        Dim wmi As New ManagementObject("Win32_LogicalDisk.DeviceID=" & Chr(34) & WindowsDisk & ":" & Chr(34))
        Dim disk_property As PropertyData = wmi.Properties("VolumeSerialNumber")
        ' The serial is read as hexadecimal into a signed 32-bit value, so serials with the top
        ' bit set come out negative; both signs are turned positive and raised by one. E.g.
        ' "FFFFFFFF" gives 2 and "0000000A" gives 11.
        Dim serial As Integer = Convert.ToInt32(disk_property.Value.ToString(), 16)
        If (serial < 0) Then
            GetSerialNum = (0 - serial) + 1
        Else
            GetSerialNum = (serial + 1)
        End If
    End Function

#End Region

#Region "Checkings"

    ''' <summary>
    ''' Checks the key file against this machine and, on a full match, sets the licence code in wkey
    ''' and the feature flags. A result of False, or an early exit, leaves wkey as the caller passed
    ''' it.
    ''' </summary>
    Private Sub ChiaveIntSW(ByRef wkey As Short, ByRef wResult As Boolean, ByRef wCompany2 As String, ByRef ChkUninstall As Boolean, _
                            ByRef wContemporary As String, ByRef wCUpath As String, _
                            Optional ByRef wEclients As Integer = 0, Optional ByRef wTipoInt As Short = 0, _
                            Optional ByRef MDBon As Boolean = False, Optional ByRef RDBon As Boolean = False, Optional ByRef TryBuy As Boolean = False, _
                            Optional ByRef TryDays As Integer = 0, Optional ByRef IsAnnual As Boolean = False)
        'richiama CHIAVEINTSWCORE
        '(wKey, wresult, wCompany2, ChkUninstall, wContemporary, wCUpath,
        'wEclients, wTipoInt, MDBon, RDBon, TryBuy, TryDays, IsAnnual)

        'input
        '   ChkUninstall - Verifica presenza Uninstall file e disponibilita' lancio

        'output
        '   wResult
        '   wCompany2 (Company name in CHIAVE)
        '   wCUpath - Verifica percorso installazione
        '   wEclients - Numero massimo di utenze
        '   wTipoInt - Verifica contratto
        '   wContemporary

        wResult = False
        Dim SerialSW As Int16
        Dim SerialSWRead As Integer
        Dim SerialSWkey As Integer
        Dim ChiaveFileHand As Int16
        Dim wTipoStr As String
        Dim wKeyStr As String
        Dim NumeroSerialHL As Int32
        Dim wSubmit As String
        Dim wCompany As String
        Dim lPsw As String
        Dim NumeroWebUsers As Integer
        Dim IsCurrentDir As Boolean
        Dim CKfileOK As Boolean
        Dim CKnumero As Integer
        Dim CKnumeroITEMP As Integer
        Dim CKdate As Integer
        Dim CKdate1 As Integer
        Dim CKdate2 As Integer
        Dim ChiaveSW2 As Boolean
        Dim data1 As Date

        CKfileOK = False
        ChiaveSW2 = False
        TryBuy = False
        IsAnnual = False

        Dim Ris As Int16
        Dim k02_NoFile As Int16
        Dim k60_TryBuy As Int16
        Dim wstringSW As String
        Dim SlaveLine() As String
        Dim i As Int16
        Dim wSubmit2 As String
        Dim RiedArr As String
        Dim curKeyEcode As Integer
        Dim file_len As Integer


' The second pass after a serial mismatch sets ChiaveSW2 and jumps back here, then compares
' against the Windows volume instead of drive C.
getSern:
        NumeroSerialHL = GetSerialNum(ChiaveSW2)
        If NumeroSerialHL = 0 Then
            If Not ChiaveSW2 Then
                NumeroSerialHL = GetSerialNum(True)
            End If
            If NumeroSerialHL = 0 Then Exit Sub
        End If
        ChiaveFileHand = FreeFile()
        FileOpen(ChiaveFileHand, KeyFileName, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
        file_len = LOF(ChiaveFileHand)
        ' A 1400-byte file holds seven 200-character lines and a 1600-byte file holds eight;
        ' SlaveLine is indexed from 1, and other lengths leave it unset.
        If file_len = (8 * 175) Then
            RiedArr = Space(1400)
            FileGet(ChiaveFileHand, RiedArr)
            ReDim SlaveLine(8)
            For i = 1 To 7
                SlaveLine(i) = Mid(RiedArr, (i - 1) * 200 + 1, 200)
            Next i
        ElseIf file_len = (8 * 200) Then
            RiedArr = Space(1600)
            FileGet(ChiaveFileHand, RiedArr)
            ReDim SlaveLine(8)
            For i = 1 To 8
                SlaveLine(i) = Mid(RiedArr, (i - 1) * 200 + 1, 200)
            Next i
        End If
        FileClose(ChiaveFileHand)
        wSubmit2 = Trim(SlaveLine(1))
        wSubmit = Trim(Left(SlaveLine(2), 30))

        ' Minimum contract file version; the file must be at least this version or ContractCodeOK
        ' returns 5.
        curKeyEcode = 115
        If ContractCodeOK(curKeyEcode, wSubmit) <> 0 Then Exit Sub
        wCUpath = Trim(Mid(SlaveLine(2), 31))
        wCompany = Trim(SlaveLine(3))
        SerialSW = Val(Mid(Trim(SlaveLine(5)), 1, 2))
        SerialSWRead = Val(Mid(Trim(SlaveLine(5)), 3, 2))
        wTipoInt = Val(Mid(Trim(SlaveLine(5)), 5, 2))
        wTipoStr = Trim(Mid(SlaveLine(5), 7, 30))
        wContemporary = Trim(Mid(SlaveLine(5), 37, 25))
        NumeroWebUsers = Val(Mid(SlaveLine(5), 62, 5))
        MobileUsersNr = Val(Mid(SlaveLine(5), 67, 5))
        lPsw = Trim(SlaveLine(6))
        wstringSW = Trim(SlaveLine(7))

        wEclients = 0
        k60_TryBuy = 0 'returnValue
        If file_len = 1400 Then
            MDBon = True
            RDBon = (InStr(UCase(wSubmit2), "ORENBURG") > 0)
        ElseIf file_len = 1600 Then
            MDBon = (Mid(SlaveLine(8), 11, 1) = 6)
            RDBon = (Mid(SlaveLine(8), 21, 1) = 6)
            ' A value v before the "Y34" marker gives the year 2093 − v, and the trial window runs
            ' from 1 January of that year to 31 March of the next; an expired window ends
            ' verification here.
            If Mid(SlaveLine(8), 34, 3) = "Y34" Then
                k60_TryBuy = Val(Left(SlaveLine(8), 2))
            End If

            If k60_TryBuy > 0 Then
                k60_TryBuy = 2093 - k60_TryBuy
                data1 = CDate(CStr(k60_TryBuy) & "/01/01")
                CKdate1 = CLng(data1.ToOADate)
                data1 = CDate(CStr(k60_TryBuy + 1) & "/03/31")
                CKdate2 = CLng(data1.ToOADate)
                TryBuy = ChiaveCheckDate(wkey, CKdate1, CKdate2, TryDays)
                If Not TryBuy Then Exit Sub
                IsAnnual = True
            End If
        End If

        ' Server types are tracked by path, so the stored counter is cleared and later matches any
        ' counter.
        If wTipoInt = 4 Or wTipoInt = 8 Or wTipoInt = 9 Then SerialSWRead = 0

        'check registro unstallfile
        Call KeyUninstallFile(CKfileOK, False, CKnumero, _
                              wTipoInt, wCUpath, IsCurrentDir)

        If ((CKnumero = 0) Or (CKnumero = SerialSWRead)) Or (wTipoInt = 4) Or (wTipoInt = 8) Or (wTipoInt = 9) Or (ChkUninstall = True) Then

            ' Install code 1 ends verification without an error code.
            If SerialSW = 1 And ChkUninstall = False Then Exit Sub     ' uninstallableError

            ' Install code 0 refuses a machine that already holds a record, reporting 6005.
            If SerialSW = 0 And CKfileOK = True Then
                If ChkUninstall = False Then
                    KeyMessageErr = 6005    'chkuninstallError
                End If
                Exit Sub
            End If

            If Not ChkUninstall Then
                If (SerialSW = 2) And (CKfileOK = False) Then
                    Exit Sub
                End If               ' fileExisting missing
                If CKfileOK And ((wTipoInt = 4) Or (wTipoInt = 8) Or (wTipoInt = 9)) Then
                    Exit Sub
                End If
            End If

            SerialSWkey = KeySerNumGet(lPsw, wSubmit2, wTipoStr, wContemporary, wCUpath, MobileUsersNr) 'reading the serial number

            If NumeroSerialHL = SerialSWkey Then
                CKnumeroITEMP = 0
            ElseIf (NumeroSerialHL - SerialSWkey) = 1 Then
                CKnumeroITEMP = -1
            Else
                If Not ChiaveSW2 Then
                    ChiaveSW2 = True
                    GoTo getSern
                Else
                    ' After both volumes fail, values from 384950000 to 749950000 are treated as
                    ' trials: start day = value / 10000 and length = value mod 1000. E.g.
                    ' 400001030 gives days 40000 to 40030.
                    If (SerialSWkey > 384950000) And (SerialSWkey < 749950000) Then
                        CKdate = SerialSWkey / 10000
                        CKdate2 = SerialSWkey Mod 1000
                        CKdate2 = CKdate + CKdate2
                        TryBuy = ChiaveCheckDate(wkey, CKdate, CKdate2, TryDays, NumeroSerialHL, SerialSWkey)
                        If Not TryBuy Then
                            KeyMessageErr = 6006 'chiaveexpiredError
                            Exit Sub
                        End If
                    Else
                        Exit Sub
                    End If
                End If
            End If

            wKeyStr = KeyConv(NumeroSerialHL + CKnumeroITEMP, lPsw, wSubmit2, wTipoStr,
                            wTipoInt, SerialSW, wContemporary, wCUpath, NumeroWebUsers)
            ' When the stored string has no web-user tail, the rebuilt tail is dropped before the
            ' comparison.
            If InStr(wstringSW, "|") = 0 And InStr(wKeyStr, "|") > 0 Then
                wKeyStr = Left(wKeyStr, InStr(wKeyStr, "|") - 1)
            End If
            If wstringSW = wKeyStr Then

                ' Type codes map to wkey: 0 gives 0, 1 gives 100, 2 gives 210, 3 gives 200, 5
                ' gives 300, and 6-9 give 0 plus the web client count; type 4 leaves wkey as
                ' passed.
                Select Case Val(Mid(Trim(SlaveLine(5)), 5, 2))
                    Case 0 'Full
                        wkey = 0
                    Case 1 ' User
                        wkey = 100
                    Case 2 'LitePlus
                        wkey = 210
                    Case 3 ' Lite
                        wkey = 200
                    Case 4 ' STUDENT
                    Case 5 'RDcode
                        wkey = 300
                    Case 6, 7, 8, 9 ' Master, Manager
                        wkey = 0
                        wEclients = Val(Mid(Trim(SlaveLine(5)), 62, 5))
                End Select

                ' Without a "Y35" block, every option follows TryBuyLicense except Broadcast,
                ' which is always on.
                Ris = InStr(SlaveLine(8), "Y35")
                If Ris = 0 Then
                    MSOfficeForAll = TryBuyLicense
                    MobileForAll = TryBuyLicense
                    CPU64B = TryBuyLicense
                    WebServices = TryBuyLicense
                    Broadcast = True
                    SAPconnector = TryBuyLicense
                    BEAM = TryBuyLicense
                    Clustering = TryBuyLicense
                    AnalyticalFunctions = TryBuyLicense
                Else
                    ' Each option is a two-digit pair after the marker minus its own offset; 1
                    ' enables it. E.g. the first pair "38" gives 11, which enables MS Office on a
                    ' client (units digit 1) and on a master (at least 10), while "28" gives 1 and
                    ' enables it only on a client.
                    k02_NoFile = Val(Mid(SlaveLine(8), Ris + 3, 2)) - 27
                    Select Case BOARD_CMS
                        Case "C"
                            MSOfficeForAll = (k02_NoFile Mod 10 = 1)
                        Case "M", "S"
                            MSOfficeForAll = (k02_NoFile >= 10)
                    End Select
                    k02_NoFile = Val(Mid(SlaveLine(8), Ris + 5, 2)) - 88
                    CPU64B = ((k02_NoFile = 1) Or TryBuyLicense)
                    k02_NoFile = Val(Mid(SlaveLine(8), Ris + 7, 2)) - 54
                    WebServices = ((k02_NoFile = 1) Or TryBuyLicense)
                    ' A blank pair turns Broadcast on, so files without that column keep it
                    ' enabled.
                    If Mid(SlaveLine(8), Ris + 9, 2) = "  " Then
                        Broadcast = True
                    Else
                        k02_NoFile = Val(Mid(SlaveLine(8), Ris + 9, 2)) - 33
                        Broadcast = ((k02_NoFile = 1) Or TryBuyLicense)
                    End If
                    k02_NoFile = Val(Mid(SlaveLine(8), Ris + 11, 2)) - 18
                    SAPconnector = ((k02_NoFile = 1) Or TryBuyLicense)
                    k02_NoFile = Val(Mid(SlaveLine(8), Ris + 13, 2)) - 27
                    MobileForAll = ((k02_NoFile = 1) Or TryBuyLicense)
                    k02_NoFile = Val(Mid(SlaveLine(8), Ris + 15, 2)) - 14
                    BEAM = ((k02_NoFile = 1) Or TryBuyLicense)
                    k02_NoFile = Val(Mid(SlaveLine(8), Ris + 17, 2)) - 14
                    Clustering = ((k02_NoFile = 1) Or TryBuyLicense)
                    k02_NoFile = Val(Mid(SlaveLine(8), Ris + 19, 2)) - 14
                    AnalyticalFunctions = ((k02_NoFile = 1) Or TryBuyLicense)
                End If
                ' The company name and success are reported only after the rebuilt key string
                ' matched.
                wCompany2 = wSubmit2
                wResult = True
            End If

        End If
    End Sub
    ''' <summary>
    ''' Returns True when the effective day lies in [TryDateFrom, TryDateTo), with TryDays = end −
    ''' day; e.g. from 40000, to 40030, day 40010 gives 20. The effective day is never earlier than
    ''' a reference taken from the file system, and a clock found behind that reference past the
    ''' window sets wkey to -8.
    ''' </summary>
    Private Function ChiaveCheckDate(ByRef wkey As Short, ByRef TryDateFrom As Integer, ByRef TryDateTo As Integer, _
                                     Optional ByRef TryDays As Integer = 0, Optional ByRef serialnum As Integer = 0, Optional ByRef serialnum2 As Integer = 0) As Boolean
        On Error Resume Next
        ChiaveCheckDate = False
        Dim LogPath As String = GetWinDir(False) & "\olecli.log"
        Dim LogExists As Boolean = False
        ' The clock as an OLE day number, rounded to a whole day by the Int32 assignment.
        Dim TempDate As Int32 = Now.ToOADate
        Dim DirDate As Int32
        Dim BoardRoot As String = GetWinDir(False)
        BoardRoot = Left(BoardRoot, InStr(BoardRoot, ":"))

        Dim f As String = ""
        ' Finds the newest creation time among the directories listed for the drive of the Windows
        ' directory; Resume Next skips entries whose attributes or times cannot be read.
        f = Dir(BoardRoot, FileAttribute.Directory)
        Do While (f <> "")
            f = BoardRoot & f
            If (GetAttr(f) And vbDirectory) = vbDirectory Then
                If DirDate < My.Computer.FileSystem.GetDirectoryInfo(f).CreationTime.ToOADate Then
                    DirDate = My.Computer.FileSystem.GetDirectoryInfo(f).CreationTime.ToOADate
                End If
            End If
            f = Dir()
        Loop

        Err.Clear()
        On Error GoTo ChkError

        If Dir(LogPath) <> "" Then
            LogExists = True
            ' The log file's time lowers the reference when it is older, so the reference is the
            ' smaller of the newest directory time and the log time.
            If FileDateTime(LogPath).ToOADate < DirDate Then
                DirDate = FileDateTime(LogPath).ToOADate
            End If
        End If
        ' Only references between day numbers 38494 and 74995 are used; outside that range the
        ' function returns False.
        If DirDate > 38494 And DirDate < 74995 Then 'anni tra 2005 e 2105
            Dim clockModified As Boolean
            If TempDate < DirDate Then
                clockModified = True
                TempDate = DirDate
            End If
            ' More than 5 days into the window, the log is rewritten when it is missing or older
            ' than the effective day, so its new time becomes a later reference.
            If TempDate - TryDateFrom > 5 Then 'upgrade del log
                If LogExists Then
                    If FileDateTime(LogPath).ToOADate < TempDate Then
                        LogExists = False
                    End If
                End If
                If Not LogExists Then
                    ChiaveCheckFileDo(LogPath)
                End If
            End If
            If TempDate >= TryDateFrom Then
                If TempDate < TryDateTo Then
                    ChiaveCheckDate = True
                    TryDays = TryDateTo - TempDate
                    serialnum = serialnum2
                Else
                    ' Past the end of the window with a clock behind the reference, the user is
                    ' warned and wkey becomes -8, which ChiaveInt reacts to by deleting the key
                    ' file.
                    If clockModified Then
                        MsgBox(" Current date has been altered ", MsgBoxStyle.Critical, " Board Try & Buy License  ")
                        wkey = -8
                    End If
                End If
            End If
        End If
ChkError:
        Err.Clear()
        Exit Function
    End Function
    ''' <summary>
    ''' Writes 1024 random bytes of value 1 to 250 into the file; its only effect used here is the
    ''' new file time, and errors are ignored.
    ''' </summary>
    Private Sub ChiaveCheckFileDo(ByRef FileChk As String)
        Dim cont256(1023) As Byte
        On Error GoTo ChkError
        Dim FHNDcheck As Int16
        Dim i As Int16
        FHNDcheck = FreeFile()
        For i = 0 To 1023
            cont256(i) = Int(250 * Rnd() + 1)
        Next i
        FileOpen(FHNDcheck, FileChk, OpenMode.Binary, OpenAccess.Write, OpenShare.Shared)
        FilePut(FHNDcheck, cont256)
        FileClose(FHNDcheck)
ChkError:
        Err.Clear()
    End Sub

    'chiaveINT() richiama CHIAVEINTCORE e ChiaveIntSW
    'chiaveintsw() richiama la funzione che ricostruisce il numero seriale del disco rigido in serialnum()
    Private Function ChiaveInt(ByRef wCompany As String, _
                              Optional ByRef wTipoInt As Short = 0, _
                          Optional ByRef MDBon As Boolean = False, Optional ByRef RDBon As Boolean = False, Optional ByRef TryBuy As Boolean = False, _
                          Optional ByRef TryDays As Integer = 0, Optional ByRef IsAnnual As Boolean = False) As Short

        ' Any runtime error jumps to ERR1 and the function returns -7.
        On Error GoTo ERR1

        Dim k02_NoFile As Int16 = -7
        ChiaveInt = k02_NoFile
        ChiaveAwake = False
        ChiaveSWkey = False

        wCompany = ""
        Dim wwebusers As Integer = 0
        wTipoInt = 0
        ' Client defaults before the file is read: MDB on, RDB off, trial assumed; a missing key
        ' file clears the trial flag and returns -7.
        MDBon = True
        RDBon = False
        TryBuy = True
        IsAnnual = False
        Dim file_len As Integer

        Call GetKeyFileName()
        If Not KeyFileExists Then
            TryBuy = False
            Exit Function
        End If

        Dim CKresult As Boolean
        Dim CKresult2 As Int16 = k02_NoFile
        Dim wSWkey As Boolean
        Dim wSerNum As String
        Dim wCUpath As String

        ' wSWkey is never assigned, so this block always runs.
        If Not wSWkey Then
            ' if the file exists with Name KeyFileName this function checks the Hardkey the else the SoftKey file
            If Len(KeyFileName) Then   ' Controllo presenza chiave in memoria HD 
                ChiaveSWkey = True
                file_len = FileLen(KeyFileName)
                ' access the hard disk HARD LOCK KEY and check if the program key is Board Software
                If file_len >= 14 * 100 Then ' is passed to the function only if the file key has as input the length of the string in Input FileContract
                    ChiaveIntSW(CKresult2, CKresult, wCompany, False, _
                                  wSerNum, wCUpath, wwebusers, wTipoInt, MDBon, RDBon, TryBuy, _
                                  TryDays, IsAnnual)
                    ' An expired trial where the clock was turned back removes the key file, so
                    ' the next start finds no key.
                    If CKresult2 = -8 Then 'TryBuyExpired
                        CKresult2 = k02_NoFile
                        Kill(KeyFileName)
                    End If
                    ' On a client, server-type keys are accepted only as trials, and every
                    ' server-type key needs either non-zero contemporary counts or web users.
                    If (wTipoInt = 4 Or wTipoInt = 8 Or wTipoInt = 9) Then
                        If BOARD_CMS = "C" Then
                            If TryBuy And Not IsAnnual Then
                            ElseIf Not TryBuy Then 'E' un licensemanager dei tipping qundi wbridge non serve
                                CKresult = False
                                wCompany = String.Empty
                            End If
                        End If
                        If wSerNum = "0000000000000000000000000" And wwebusers = 0 Then
                            CKresult = False
                            wCompany = String.Empty
                        End If
                    End If
                    ' Only a verified key returns the code from ChiaveIntSW; every other path ends
                    ' at rtsp2 with -7, though the ByRef outputs may already hold values read from
                    ' the file.
                    If CKresult Then ' True path
                        ChiaveInt = CKresult2
                        Exit Function
                    Else
                        GoTo rtsp2
                    End If
                Else
                    GoTo rtsp2
                End If
            End If
        End If

        TryBuy = False
        If HLTypeNr = k02_NoFile Then
            ChiaveSWkey = True
            ChiaveAwake = False
            GoTo rtsp2
        End If

ERR1:
        Resume rtsp2

' The shared exit for failures and errors returns -7, which the constructor maps to Deny.
rtsp2:
        ChiaveInt = 0
        ChiaveInt = k02_NoFile
    End Function

#End Region

    ''' <summary>
    ''' Splits the 25-character contemporary field into five 5-digit counts; e.g.
    ''' "0000500003000000000000002" gives full 5, user 3 and office 2, so CMSusersNr is 8 and CMScu
    ''' is True unless the type is 9. A blank field leaves all counts at 0.
    ''' </summary>
    Private Sub CMSusersSet(ByRef wContemporary As String, ByRef wTipoInt As Short)
        ' get cms license type from KEY REG. FIELD A
        ' Analyse and setup user number to CMS license Type
        CMSfullNr = 0
        CMSuserNr = 0
        CMSlitpNr = 0
        CMSliteNr = 0
        CMSofficeNr = 0
        CMSusersNr = 0
        If Trim(wContemporary) <> String.Empty Then
            CMSfullNr = CInt(Mid(wContemporary, 1, 5))
            CMSuserNr = CInt(Mid(wContemporary, 6, 5))
            CMSlitpNr = CInt(Mid(wContemporary, 11, 5))
            CMSliteNr = CInt(Mid(wContemporary, 16, 5))
            CMSofficeNr = CInt(Mid(wContemporary, 21, 5))
            CMSusersNr = CMSfullNr + CMSuserNr + CMSlitpNr + CMSliteNr
        End If
        CMScu = wTipoInt <> 9 And CMSusersNr > 0
    End Sub

    ''' <summary>
    ''' Calls the ANSI API with a 255-character buffer of NULs, cuts the result at the first NUL and
    ''' returns it upper-cased; errors are ignored and return what the buffer holds.
    ''' </summary>
    Private Function GetWinDir(ByRef wSystem As Boolean) As String
        On Error Resume Next
        Dim TempWin As String
        Dim RetVal As Integer
        Dim Msize As Int16
        TempWin = New String(Chr(0), 255)
        Msize = 255
        If wSystem Then
            RetVal = GetSystemDirectory(TempWin, Msize)
        Else
            RetVal = GetWindowsDirectory(TempWin, Msize)
        End If
        TempWin = UCase(Trim(TempWin))
        If InStr(TempWin, vbNullChar) > 0 Then
            TempWin = Left(TempWin, InStr(TempWin, vbNullChar) - 1)
        End If
        GetWinDir = UCase(Trim(TempWin))
    End Function

#Region "API"
    Public Declare Function GetSystemDirectory Lib "kernel32" Alias "GetSystemDirectoryA" _
    (ByVal lpBuffer As String, ByVal nSize As Int32) As Int32

    Public Declare Function GetWindowsDirectory Lib "kernel32" Alias "GetWindowsDirectoryA" _
    (ByVal lpBuffer As String, ByVal nSize As Int32) As Int32
#End Region

    ''' <summary>
    ''' Snapshot of the licence state as strings for display; KeyFileExists is listed only outside
    ''' standalone mode, and several keys differ from the field names, e.g. "Broadcasting" and the
    ''' "BEAM" prefixes.
    ''' </summary>
    Public Function GetKeyProperties() As Dictionary(Of String, String)
        Dim p = New Dictionary(Of String, String)
        p.Add("KeyFileName", KeyFileName)
        If LicenseMode <> LicenseModeEnum.StandAlone Then
            p.Add("KeyFileExists", KeyFileExists)
        End If

        p.Add("KeyMessageCompany", KeyMessageCompany)
        p.Add("KeyMessageLicense", KeyMessageLicense)
        p.Add("KeyMessageEngine", KeyMessageEngine)
        p.Add("KeyMessageErr", KeyMessageErr.ToString())
        p.Add("MDBenabled", MDBenabled.ToString())
        p.Add("RDBenabled", RDBenabled.ToString())
        p.Add("TryBuyLicense", TryBuyLicense.ToString())
        p.Add("License", License.ToString())
        p.Add("LicenseMode", LicenseMode.ToString())
        p.Add("IsAnnual", IsAnnual.ToString())
        p.Add("TryDays", TryDays.ToString())
        p.Add("UserNrTot", UserNrTot.ToString())
        p.Add("CMSusersNr", CMSusersNr.ToString())
        p.Add("CMSfullNr", CMSfullNr.ToString())
        p.Add("CMSuserNr", CMSuserNr.ToString())
        p.Add("CMSlitpNr", CMSlitpNr.ToString())
        p.Add("CMSliteNr", CMSliteNr.ToString())
        p.Add("CMSofficeNr", CMSofficeNr.ToString())
        p.Add("MobileUsersNr", MobileUsersNr.ToString())
        p.Add("MSOfficeForAll", MSOfficeForAll.ToString())
        p.Add("MobileForAll", MobileForAll.ToString())
        p.Add("CPU64B", CPU64B.ToString())
        p.Add("WebServices", WebServices.ToString())
        p.Add("Broadcasting", Broadcast.ToString())
        p.Add("SAPconnector", SAPconnector.ToString())
        p.Add("BEAM Predictive", BEAM.ToString())
        p.Add("BEAM Clustering", Clustering.ToString())
        p.Add("BEAM AnalyticalFunctions", AnalyticalFunctions.ToString())
        Return p
    End Function
End Class
