' Reads a license file, decrypts it with a key built from each local MAC address, and parses the
' recovered text into aspect categories to capture and four header labels. A run then steps
' through the aspects of each selected category, one per timer tick, and hands each to the
' SnapshotWindow for capture while this window shows progress. The members share dDic (category
' name to inheritance flag), lDic (category name to current aspect index, 64 once finished), the
' current category in currObj, abbass and numLoop, and snapshotWin.isDone, which holds back the
' next capture until the last one ends. getSelection must fill lDic before startTimer and
' processNext run. A code typed into the window reveals a button that decrypts the stored files
' into the Custom Objects folder.
Imports Afw.Interop.ABBObjectAutomationInterfaces
Imports Afw.AspectObjects.Engineering
Imports System.IO
Imports System.Security.Cryptography
Imports System.Net.NetworkInformation
Imports System.Windows
Imports System.Windows.Input
Imports Resources

Class MainWindow
    Private abbSys As ABBSystem
    Private systems As ABBSystems
    Private abbObj As ABBObject
    Private abbas As ABBAspect
    Private abbass As ABBAspects
    ''' <summary>
    ''' Maps each category name parsed from the license text to its flag text; "true" or "True"
    ''' means inherited aspects are included. Its key set also drives getSelection and the counter
    ''' resets.
    ''' </summary>
    Private dDic As New Dictionary(Of String, String)
    ''' <summary>
    ''' Per category, the index of the last aspect requested: 0 before a run, 64 once the category
    ''' is finished. Only categories with more than one aspect get an entry.
    ''' </summary>
    Private lDic As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Aspect count of the current category, set by getCalcObject; processNext moves on once the
    ''' index reaches numLoop - 1.
    ''' </summary>
    Private numLoop As Integer = 600
    Private currObj As String
    Private compTimer As System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Toggled by startTimer; processNext only starts captures while it is true.
    ''' </summary>
    Private blnStarted As Boolean
    Private snapshotWin As SnapshotWindow
    Private objMgr As IAfwObjectManager
    Private dDic2 As New Dictionary(Of String, String)
    ''' <summary>
    ''' Letters and digits typed into the window, compared with strRewardP in Window_KeyUp.
    ''' </summary>
    Private strKey As String = ""
    ''' <summary>
    ''' True once a run has been set up. While it is set, getSelection and startTimer skip their
    ''' resets, so Stop followed by Start resumes at the same aspect. processNext clears it when
    ''' every category is done.
    ''' </summary>
    Private blnReady As Boolean
    Private strpStr As String
    ''' <summary>
    ''' Holds the /ld value in lower case; "with" keeps the window open and turns off the automatic
    ''' start.
    ''' </summary>
    Private strdownStr As String
    Private strToFile As String
    Private strToDecFile As String
    Private strToResFile As String
    Private strProfile As String = "<profile-password>"
    Private strRewardP As String = "<unlock-code>"
    Private strMacSuffix As String = "090909"
    Private strKeyFileName As String = "/public.key"
    ''' <summary>
    ''' Folder of the running assembly, taken from its CodeBase with the "file:\" prefix removed;
    ''' this is the second place searched for the key file.
    ''' </summary>
    Private strAppDir As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase).Replace("file:\", "")
    Private intTimerVal As Integer
    Private intAdjTimer As Integer
    Private strAppDirName2 As String

    Public Sub New()
        ' Registered before any ABB object is created, so assemblies those objects depend on can
        ' be loaded from the Graphic Builder folder.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf AssemblyResolve
        Try
            systems = New ABBSystems()
            abbSys = systems.DefaultSystem
        Catch ex As Exception
            Dim res As MessageBoxResult = MessageBox.Show("No Connection to AssetSuite found.")
            Me.Close()
            Exit Sub
        End Try

        ' For example, "/lp=D:\Data /st=120" gives a local directory of D:\Data and a 120-second
        ' interval.
        dDic2 = getCommandParams()
        If Not dDic2.TryGetValue("Local Directory", strpStr) Then
            strpStr = "C:\SerialLoggerData\Store2"
        End If
        If Not dDic2.TryGetValue("Local Use Backslash", strdownStr) Then
            strdownStr = "false"
        End If
        If Not dDic2.TryGetValue("Timer Sec", intTimerVal) Then
            intTimerVal = 30
        End If
        ' Values below 30 are raised to 30 and values above 600 lowered to 600, so captures are
        ' started every 30 to 600 seconds.
        If intTimerVal < 30 Then
            intTimerVal = 30
        ElseIf intTimerVal > 600 Then
            intTimerVal = 600
        End If

        If Not System.IO.Directory.Exists(strpStr) Then
            Dim resBox As MessageBoxResult = MessageBox.Show("Directory " & strpStr & " does not exist. Nothing to do. Quitting")
            Me.Close()
            Exit Sub
        End If

        ' Every working folder sits under the local directory, for example
        ' C:\SerialLoggerData\Store2\Stored Files.
        strAppDirName2 = strpStr & "\AppData"
        strToFile = strpStr & "\Stored Files"
        strToDecFile = strpStr & "\Decrypted Files"
        strToResFile = strpStr & "\Custom Objects"

        InitializeComponent()

        LblMac.Content = ""

        ' One object manager is shared by every GetGraphic call and disposed in Window_Closing.
        objMgr = AfwAspectDirectoryBasedRepository.CreateObjectManager

        Try
            If Not (Directory.Exists(strToFile)) Then
                Dim di As DirectoryInfo = System.IO.Directory.CreateDirectory(strToFile)
            End If
            If Not (Directory.Exists(strToDecFile)) Then
                Dim di As DirectoryInfo = System.IO.Directory.CreateDirectory(strToDecFile)
            End If

            If Not (Directory.Exists(strAppDirName2)) Then
                System.IO.Directory.CreateDirectory(strAppDirName2)
            End If
            If Not Directory.Exists(strToFile & "\Error Files") Then
                Dim di As DirectoryInfo = System.IO.Directory.CreateDirectory(strToFile & "\Error Files")
            End If
            If Not Directory.Exists(strToDecFile & "\Error Files") Then
                Dim di As DirectoryInfo = System.IO.Directory.CreateDirectory(strToDecFile & "\Error Files")
            End If

            ' Each MAC address plus strMacSuffix forms a candidate password. The key text is tried
            ' with each in turn until one decrypts to non-empty text, and a CryptographicException
            ' just moves on to the next adapter.
            Dim macList As ArrayList = getMacAddress()
            Dim A As Integer = 0
            Dim strKey As String = ""
            Dim blnFound As Boolean = False
            ' The copy in AppData is preferred over the one beside the executable.
            If File.Exists(strAppDirName2 & strKeyFileName) Then
                strKey = File.ReadAllText(strAppDirName2 & strKeyFileName)
            ElseIf File.Exists(strAppDir & "\" & strKeyFileName) Then
                strKey = File.ReadAllText(strAppDir & "\" & strKeyFileName)
            End If
            Do Until A >= macList.Count Or blnFound = True
                Dim somekey As New StringCipher(macList.Item(A) & strMacSuffix)
                Try
                    LblMac.Content = somekey.Decrypt(strKey)
                    If LblMac.Content <> "" Then
                        blnFound = True
                    End If
                Catch ex As CryptographicException

                End Try

                somekey = Nothing
                A = A + 1
            Loop

        Catch ex As Exception
            Dim resBox As MessageBoxResult = MessageBox.Show(ex.Message)

        End Try

        ' The label is empty only when no adapter recovered the text, and Start is enabled only
        ' when some text was recovered.
        If LblMac.Content = "" Then
            LblMac.Content = "No Access granted for this machine" & Environment.NewLine & "Contact Alex, Sam or Chris for correct code"
        Else
            BtnStart.IsEnabled = True
        End If
        Dim macList2 As String = LblMac.Content.ToString
        ' The recovered text is read line by line. Lines after "// Tags" are not taken as
        ' categories, "// Custom" or "// Updated" end that section, and lines in "// Aspect
        ' Objects" do not fill the labels.
        Dim strOb As String() = macList2.Split(New [String]() {System.Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
        Dim strCurrTag As String = ""
        dDic.Clear()

        For i As Integer = 0 To strOb.Length - 1
            Dim sLine As String = strOb(i)
            If sLine.Trim.StartsWith("// Tags") Then
                strCurrTag = "// Tags"
            End If
            If sLine.Trim.StartsWith("// Custom") Or sLine.Trim.StartsWith("// Updated") Then
                strCurrTag = ""
            End If
            If sLine.Trim.StartsWith("// Aspect Objects") Then
                strCurrTag = "// Aspect Objects"
            End If
            If strCurrTag <> "// Tags" Then
                ' A line ending in a flag becomes a dDic entry. The key is the text without its
                ' last three characters and the value is its last character, so "Name=-1" gives
                ' key "Name" and value "1".
                If sLine.Trim.EndsWith("true") Or sLine.Trim.EndsWith("=-1") Or sLine.Trim.EndsWith("=0") Or sLine.Trim.EndsWith("True") Or sLine.Trim.EndsWith("false") Or sLine.Trim.EndsWith("False") Then
                    If sLine.TrimStart(New [Char]() {" "c}).StartsWith("//") Then
                        dDic.Add(sLine.TrimStart(New [Char]() {" "c}).Substring(2, (sLine.Length - 3)).Trim, sLine.Substring(sLine.Length - 1).Trim)
                    Else
                        dDic.Add(sLine.Substring(0, sLine.Length - 3).Trim, sLine.Substring(sLine.Length - 1).Trim)
                    End If
                End If
            End If
            ' Outside "// Aspect Objects", lines fill Label2, Label1, Label3 and Label6 in that
            ' order. A "// System" line clears all four so the next four lines refill them.
            If strCurrTag <> "// Aspect Objects" Then
                If sLine.Trim.StartsWith("// System") Then
                    Label2.Content = ""
                    Label1.Content = ""
                    Label3.Content = ""
                    Label6.Content = ""
                ElseIf Label2.Content = "" Then
                    Label2.Content = sLine.Trim
                ElseIf Label1.Content = "" Then
                    Label1.Content = sLine.Trim
                ElseIf Label3.Content = "" Then
                    Label3.Content = sLine.Trim
                ElseIf Label6.Content = "" Then
                    Label6.Content = sLine.Trim
                End If

            End If
        Next
        ' Created once Label6 holds the sender address, which goes under each snapshot.
        snapshotWin = New SnapshotWindow(strProfile, strToFile, strToDecFile, strAppDirName2, intTimerVal, Label6.Content)
        ' Setting isDone lets the first processNext call start a capture at once.
        snapshotWin.isDone = True
        ' Unless /ld=With was given (getCommandParams lowercases it to "with"), a licensed machine
        ' starts capturing at once and an unlicensed one closes.
        If strdownStr <> "with" Then
            If BtnStart.IsEnabled Then
                getSelection()
                startTimer()
            Else
                CloseWindow(True)
            End If

        End If

        snapshotWin.Activate()
        snapshotWin.Show()
    End Sub

    ''' <summary>
    ''' Returns the physical address text of every interface that has one, in the hex form
    ''' PhysicalAddress.ToString gives.
    ''' </summary>
    Function getMacAddress()
        Dim nic As NetworkInterface = Nothing
        Dim sMacAddress As String = ""
        Dim macs As New ArrayList()
        For Each nic In NetworkInterface.GetAllNetworkInterfaces()
            sMacAddress = nic.GetPhysicalAddress.ToString
            If sMacAddress <> "" Then
                macs.Add(sMacAddress)
            End If
        Next
        nic = Nothing
        Return macs
    End Function

    ''' <summary>
    ''' Picks the first category in lDic whose counter is below 64, loads its aspects with
    ''' inheritance set from dDic, and sets numLoop to their count. When none qualifies, currObj
    ''' stays "" and numLoop stays 60.
    ''' </summary>
    Private Sub getCalcObject()
        numLoop = 60
        currObj = ""
        For Each k As String In lDic.Keys
            If lDic(k) < 64 Then
                currObj = k

                abbass = abbSys.AspectCategories.AspectCategory(currObj).Aspects
                If dDic(currObj) = "true" Or dDic(currObj) = "True" Then
                    abbass.IncludeInheritedAspects(True)
                Else
                    abbass.IncludeInheritedAspects(False)
                End If
                numLoop = abbass.Count
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs once per tick. The old timer is stopped first and a new one is armed at the end, so one
    ''' chain of ticks exists. When the previous capture is still busy (isDone false), the call only
    ''' re-arms the timer.
    ''' </summary>
    Private Sub processNext()
        If Not compTimer Is Nothing Then
            compTimer.IsEnabled = False
            compTimer.Stop()
            compTimer = Nothing
        End If
        ' A category is picked only when none is current, as at the start of a run.
        If currObj = "" Then
            getCalcObject()
        End If
        If snapshotWin.isDone And blnStarted Then
            abbas = Nothing
            If currObj <> "" Then
                ' Example with numLoop 5: counters 0 to 3 each advance by one and fetch that
                ' aspect; at 4 the category is finished.
                If lDic.Item(currObj) < (numLoop - 1) Then
                    lDic.Item(currObj) = lDic.Item(currObj) + 1
                    abbas = abbass.Aspect(lDic.Item(currObj))
                    abbObj = abbas.Object
                    lblFile.Content = abbas.AspectCategory.Name & " - " & (lDic.Item(currObj) + 1).ToString & "  of " & numLoop & "    " & abbObj.Name & " " & abbas.Name
                Else
                    ' A finished category keeps a counter of 64, which getCalcObject passes over,
                    ' so the next category is picked, or none when all are done.
                    lDic.Item(currObj) = 64
                    getCalcObject()
                    If currObj <> "" Then
                        lDic.Item(currObj) = lDic.Item(currObj) + 1
                        abbas = abbass.Aspect(lDic.Item(currObj))
                        abbObj = abbas.Object
                        lblFile.Content = abbas.AspectCategory.Name & " - " & (lDic.Item(currObj) + 1).ToString & "  of " & numLoop & "    " & abbObj.Name & " " & abbas.Name
                    End If
                End If
            End If

            If currObj = "" Then
                lblFile.Content = "Stopped getting data"
                blnReady = False
                ' Without /ld=with this closes the window; with it, the run only stops.
                CloseWindow(False)
                Exit Sub
            Else
                ' No further capture starts until isDone is true again.
                snapshotWin.isDone = False
                snapshotWin.GetGraphic(abbObj, abbas, objMgr, dDic(currObj))
            End If

        End If

        compTimer = New System.Windows.Threading.DispatcherTimer()
        AddHandler compTimer.Tick, New EventHandler(AddressOf processNext)
        compTimer.Interval = New TimeSpan(0, 0, 0, intTimerVal)
        compTimer.Start()
    End Sub

    Private Sub BtnStart_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles BtnStart.Click
        getSelection()
        startTimer()
    End Sub

    ''' <summary>
    ''' Builds lDic from the dDic keys and lists each category's name and aspect count in LblMac. A
    ''' category whose lookup throws is skipped, and one with 0 or 1 aspects gets no counter, so it
    ''' is never captured.
    ''' </summary>
    Private Sub getSelection()
        Dim sAspObj As ABBAspects

        If Not blnReady Then
            LblMac.Content = ""
            currObj = ""
            lDic.Clear()
            For Each k As String In dDic.Keys
                Try
                    sAspObj = abbSys.AspectCategories.AspectCategory(k).Aspects
                    If dDic(k) = "true" Or dDic(k) = "True" Then
                        sAspObj.IncludeInheritedAspects(True)
                    Else
                        sAspObj.IncludeInheritedAspects(False)
                    End If
                    LblMac.Content = LblMac.Content & Environment.NewLine & abbSys.AspectCategories.AspectCategory(k).Name.PadRight(70) & " - " & sAspObj.Count.ToString
                    If sAspObj.Count > 1 Then
                        lDic.Add(k, 0)

                    End If
                Catch ex As Exception

                End Try

            Next
            sAspObj = Nothing
        End If

    End Sub

    Private Sub cmdStartStop()
        If Not blnStarted Then
            BtnStart.Content = "Start"
            lblStop.Visibility = Windows.Visibility.Visible
            lblRunning.Visibility = Windows.Visibility.Hidden
        Else
            BtnStart.Content = "Stop"
            lblStop.Visibility = Windows.Visibility.Hidden
            lblRunning.Visibility = Windows.Visibility.Visible

        End If
    End Sub

    ''' <summary>
    ''' Each call flips between running and stopped. On the first start of a run, files left in
    ''' Stored Files and Decrypted Files are moved into their Error Files subfolders and every
    ''' counter is reset before capturing begins.
    ''' </summary>
    Private Sub startTimer()
        blnStarted = Not blnStarted
        cmdStartStop()
        If Not blnReady Then
            blnReady = True
            Dim str1 As String
            Dim lstr As String
            Dim astr() As String
            Dim name As String
            astr = Directory.GetFiles(strToFile)
            For Each name In astr
                ' For example, "...\Stored Files\a.dat" moves to "...\Stored Files\Error
                ' Files\a.dat", and an existing file of that name is deleted first.
                lstr = (name.Replace(strToFile, strToFile & "\Error Files"))
                If System.IO.File.Exists(lstr) = True Then
                    System.IO.File.Delete(lstr)
                End If
                Try
                    System.IO.File.Move(name, lstr)
                Catch ex As Exception
                    Dim resbox As MessageBoxResult = MessageBox.Show(name & " - memory lock preventing Copy - skipping")
                End Try

            Next

            astr = Directory.GetFiles(strToDecFile)
            For Each name In astr
                lstr = (name.Replace(strToDecFile, strToDecFile & "\Error Files"))
                If System.IO.File.Exists(lstr) = True Then
                    System.IO.File.Delete(lstr)
                End If
                Try
                    System.IO.File.Move(name, lstr)
                Catch ex As Exception
                    Dim resbox As MessageBoxResult = MessageBox.Show(name & " - memory lock preventing Copy - skipping")
                End Try

            Next
            For Each str1 In dDic.Keys
                If lDic.ContainsKey(str1) Then
                    lDic(str1) = 0
                End If
            Next
        End If
        If blnStarted Then
            processNext()
        End If

    End Sub

    Private Sub BtnClose_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles BtnClose.Click
        CloseWindow(True)
    End Sub
    Private Sub CloseWindow(ByVal blnForce As Boolean)

        ' Without /ld=with every call closes the window. With it, only forced calls close; other
        ' calls just show the stopped state.
        If strdownStr <> "with" Or blnForce Then
            Me.Close()
            Me.Close()
        Else
            blnStarted = False
            cmdStartStop()
        End If
    End Sub
    ''' <summary>
    ''' Switches are matched case-insensitively. /ld and /st values are lower-cased, while /lp keeps
    ''' its case. A switch given twice makes Add throw.
    ''' </summary>
    Private Function getCommandParams() As Dictionary(Of String, String)
        Dim runParams As New Dictionary(Of String, String)
        Dim coms As String() = Environment.GetCommandLineArgs()
        Dim strKey = "help"
        Dim strVal = ""
        For Each kom As String In coms
            If kom.ToLower.StartsWith("/lp=") Then
                strVal = kom.Substring(kom.IndexOf("=") + 1)
                runParams.Add("Local Directory", strVal)
            End If
            If kom.ToLower.StartsWith("/ld=") Then
                strVal = (kom.Substring(kom.IndexOf("=") + 1)).ToLower
                runParams.Add("Local Use Backslash", strVal)
            End If
            If kom.ToLower.StartsWith("/st=") Then
                strVal = (kom.Substring(kom.IndexOf("=") + 1)).ToLower
                runParams.Add("Timer Sec", strVal)
            End If

        Next


        Return runParams
    End Function

    Private Function AssemblyResolve(ByVal sender As Object, ByVal args As ResolveEventArgs) As System.Reflection.Assembly
        Try
            ' The simple assembly name is the part of the full name before the first comma.
            Dim key As String = args.Name.Split(New [Char]() {","c})(0)

            If key.StartsWith("ABB.xA.ProcessGraphics.Adapter.Implementation") Then
                Return Nothing
            End If

            ' Prepend the path where assemblies are stored on host system

            Dim localPath As String = Environment.GetEnvironmentVariable("ProgramFiles") + "\ABB Industrie AG\800xA\System\Graphic Builder\"
            ' Searches the Graphic Builder folder under ProgramFiles, first with "Program Files
            ' (x86)" changed to "Program Files", then as given. Nothing is returned when no DLL is
            ' found or any step throws.
            Dim extraPath As String = localPath
            extraPath = extraPath.Replace("Program Files (x86)", "Program Files")

            Dim searchPaths() As String = {extraPath, localPath}

            For Each p As String In searchPaths
                Dim path As String = p & "\" & key & ".dll"
                If IO.File.Exists(path) Then
                    Return System.Reflection.Assembly.LoadFrom(path)
                End If
            Next
        Catch ex As Exception
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' While BtnHide is visible, typing only clears the buffer. Otherwise letters are added by key
    ''' name, NumPad digits after their six-character "NumPad" prefix, and top-row digits after
    ''' their "D" prefix, so D5 and NumPad5 both add "5".
    ''' </summary>
    Private Sub Window_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        If BtnHide.Visibility = Windows.Visibility.Visible Then
            strKey = ""
        Else
            If e.Key >= Input.Key.A And e.Key <= Input.Key.Z Then
                strKey = strKey & e.Key.ToString
            End If
            If e.Key >= Input.Key.NumPad0 And e.Key <= Input.Key.NumPad9 Then
                strKey = strKey & e.Key.ToString.Substring(6)
            End If
            If e.Key >= Input.Key.D0 And e.Key <= Input.Key.D9 Then
                strKey = strKey & e.Key.ToString.Substring(1)
            End If
            ' The decrypt button appears once the buffer ends with the code. While the buffer is
            ' still a prefix of the code, collection continues. Any other key shows BtnHide, which
            ' stops collection until it is clicked.
            If strKey.EndsWith(strRewardP) Then
                BtnHide.Visibility = Windows.Visibility.Hidden
                BtnFileDecrypt.Visibility = Windows.Visibility.Visible
            ElseIf strRewardP.StartsWith(strKey) Then
                BtnFileDecrypt.Visibility = Windows.Visibility.Hidden
            Else
                BtnHide.Visibility = Windows.Visibility.Visible
                BtnFileDecrypt.Visibility = Windows.Visibility.Hidden
            End If
        End If

    End Sub

    Private Sub BtnHide_Click(sender As Object, e As RoutedEventArgs) Handles BtnHide.Click
        BtnHide.Visibility = Windows.Visibility.Hidden
        BtnFileDecrypt.Visibility = Windows.Visibility.Hidden
        ' Clearing the buffer here makes typing start over.
        strKey = ""
    End Sub

    ''' <summary>
    ''' Empties or creates Custom Objects, then decrypts each file in Stored Files with the profile
    ''' password and appends the result to a file of the same name in Custom Objects.
    ''' </summary>
    Private Sub BtnFileDecrypt_Click(sender As Object, e As RoutedEventArgs) Handles BtnFileDecrypt.Click
        Me.Cursor = Input.Cursors.Wait
        Dim readValue As String
        Dim lstr As String
        Dim name As String

        If Directory.Exists(strToResFile) Then

            Dim astr() As String = Directory.GetFiles(strToResFile)
            For Each name In astr
                File.Delete(name)
            Next
        Else
            Dim di As DirectoryInfo = System.IO.Directory.CreateDirectory(strToResFile)
        End If
        Dim astr2() As String = Directory.GetFiles(strToFile)
        For Each name In astr2

            readValue = snapshotWin.Decrypt(name, strProfile)
            ' The part of the path after strToFile, such as "\a.dat", is added to the Custom
            ' Objects path.
            Dim sw As New StreamWriter(strToResFile & name.Substring(strToFile.Length), True)
            sw.WriteLine(readValue)
            sw.Close()
            sw.Dispose()
            sw = Nothing
        Next

        Me.Cursor = Nothing
        MessageBox.Show("Done Decrypt - Ready to proceed with viewing the valid files")


    End Sub

    ''' <summary>
    ''' Resets the counters, drops the system and aspect references, and disposes the object manager
    ''' and snapshot window.
    ''' </summary>
    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing


        For Each k As String In dDic.Keys
            If lDic.ContainsKey(k) Then
                lDic.Item(k) = 0
            End If
        Next
        abbSys = Nothing
        systems = Nothing

        abbas = Nothing
        abbass = Nothing
        ' objMgr and snapshotWin may be Nothing when the constructor closed the window early.
        If Not objMgr Is Nothing Then
            objMgr.Dispose()
        End If
        If Not snapshotWin Is Nothing Then
            snapshotWin.Dispose()
        End If

    End Sub

End Class
