' Each job is run as its caller runs it: DocumentMerger.exe under mono with one command line, the file list
' joined by CRLF; results are read back with PdfReader. The pages of each made PDF have their own widths.
Public Class DocumentMergerTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own random folder under the temp path, because xUnit builds a new
    ''' instance of the class for every test, and Dispose removes the folder with everything the
    ''' test left in it.
    ''' </summary>
    Private ReadOnly strDir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' DocumentMerger.exe is started from here, and the exporter's log is looked for here too.
    ''' </summary>
    Private ReadOnly strExeDir As String = AppDomain.CurrentDomain.BaseDirectory
    ' Set by a test that expects message boxes: Run presses Return on them with xdotool.
    Private boolConfirm As Boolean = False

    Public Sub New()
        Directory.CreateDirectory(strDir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(strDir, True)
    End Sub

    ''' <summary>
    ''' Makes one page per entry in widths, each 500 high and showing its own name. strPassword is
    ''' the user password and strPassword &amp; strOwnerPassword the owner password, so ("pw", "")
    ''' gives owner "pw", while ("", "owner") gives a file that opens without a password.
    ''' </summary>
    Private Function MakePdf(ByVal strName As String, ByVal widths As Integer(), Optional ByVal strPassword As String = "", Optional ByVal boolRotate As Boolean = False, Optional ByVal strOwnerPassword As String = "") As String
        Dim strPath As String = Path.Combine(strDir, strName)
        Dim document As New Document()

        Using stream As New FileStream(strPath, FileMode.Create)
            Dim writer As PdfWriter = PdfWriter.GetInstance(document, stream)
            ' With an owner password alone the file opens without one, but its pages can't be copied.
            If strPassword & strOwnerPassword <> "" Then
                Dim encoding As System.Text.Encoding = System.Text.Encoding.ASCII
                ' Printing is the only permission granted, so page copying is refused on any
                ' encrypted file made here.
                writer.SetEncryption(encoding.GetBytes(strPassword), encoding.GetBytes(strPassword & strOwnerPassword), PdfWriter.AllowPrinting, PdfWriter.ENCRYPTION_AES_128)
            End If
            For Each width In widths
                ' A rotated page is stored 500 wide with /Rotate 90, and shown as wide as asked.
                document.SetPageSize(If(boolRotate, New Rectangle(500, width).Rotate(), New Rectangle(width, 500)))
                ' SetPageSize only takes effect on the next page, so it must come before Open for
                ' the first page and before NewPage for every later one.
                If document.IsOpen() Then document.NewPage() Else document.Open()
                document.Add(New Paragraph(strName))
            Next
            document.Close()
        End Using
        Return strPath
    End Function

    ''' <summary>
    ''' GetPageSizeWithRotation applies each page's /Rotate. A rotated page made with width 301
    ''' therefore reads back as 301, which lets one width list check both order and content.
    ''' </summary>
    Private Function Widths(ByVal strPath As String) As Integer()
        Dim reader As New PdfReader(strPath)
        ' PdfReader numbers pages from 1, so page i goes to slot i - 1.
        Dim result(reader.NumberOfPages - 1) As Integer

        For i = 1 To reader.NumberOfPages
            result(i - 1) = reader.GetPageSizeWithRotation(i).Width
        Next
        reader.Close()
        Return result
    End Function

    Private Sub Run(ByVal strFiles As String(), ByVal ParamArray strParams As String())
        ' Builds the command line as the quoted exe, then all files in one quoted argument split
        ' by CRLF, then the parameters joined by spaces. For example, {a, b} with (out, False)
        ' becomes "…DocumentMerger.exe" "a<CRLF>b" out False. A parameter containing a space would
        ' therefore split in two.
        Dim strArgs As String = """" & Path.Combine(strExeDir, "DocumentMerger.exe") & """ """ & Join(strFiles, vbCrLf) & """ " & Join(strParams, " ")

        Using oProcess As Process = Process.Start(New ProcessStartInfo("mono", strArgs) With {.UseShellExecute = False})
            ' Waits up to 100 seconds in one-second steps. Between waits, when boolConfirm is set,
            ' xdotool focuses the visible window titled exactly DocumentMerger and presses Return.
            For i = 1 To 100
                If oProcess.WaitForExit(1000) Then Return
                If boolConfirm Then Process.Start("xdotool", "search --onlyvisible --name ^DocumentMerger$ windowfocus --sync key Return").WaitForExit()
            Next
            ' The process is killed before failing, so a hung run doesn't outlive the test.
            oProcess.Kill()
            Assert.Fail("DocumentMerger did not end; a message box may be open")
        End Using
    End Sub

    ' The exporter stand-in runs on its own after DocumentMerger ends, so its log is waited for.
    Private Function ExporterLogged(ByVal strLine As String) As Boolean
        Dim strLog As String = Path.Combine(strExeDir, "ELREVANDocumentExporter.log")

        ' Polls for at most 100 × 200 ms, which is 20 seconds.
        For i = 1 To 100
            If File.Exists(strLog) AndAlso File.ReadAllLines(strLog).Contains(strLine) Then Return True
            Threading.Thread.Sleep(200)
        Next
        Return False
    End Function

    <Fact>
    Public Sub MergeWritesAllPagesInListOrderAndDeletesTheInputs()
        Dim strOut As String = Path.Combine(strDir, "out.pdf")
        Dim strFiles As String() = {MakePdf("a.pdf", {201, 202}), MakePdf("b.pdf", {301}, boolRotate:=True), MakePdf("c.pdf", {401})}

        ' The parameters are the output path and False for the print flag.
        Run(strFiles, strOut, "False")

        Assert.Equal({201, 202, 301, 401}, Widths(strOut))
        Assert.All(strFiles, Sub(strFile) Assert.False(File.Exists(strFile)))
    End Sub

    <Fact>
    Public Sub MergeNeedsTwoEntriesAndSkipsOneThatNamesNoFile()
        Dim strOut As String = Path.Combine(strDir, "out.pdf")

        ' A list with one entry yields no output and leaves its input in place.
        Run({MakePdf("a.pdf", {201})}, strOut, "False")
        Assert.False(File.Exists(strOut))
        Assert.True(File.Exists(Path.Combine(strDir, "a.pdf")))

        ' The missing none.pdf is passed over, and the two real files still merge.
        Run({MakePdf("a.pdf", {201}), Path.Combine(strDir, "none.pdf"), MakePdf("b.pdf", {301})}, strOut, "False")
        Assert.Equal({201, 301}, Widths(strOut))
    End Sub

    <Fact>
    Public Sub TryPasswordProtectedPDFOpensOnlyWithTheRightPassword()
        Dim strSecret As String = MakePdf("secret.pdf", {201}, "pw")
        Dim oMerge As New DocumentMerger.PdfManipulation2

        ' Any failure to open, such as a missing or wrong password, lands in the error handler and
        ' returns False.
        Assert.False(oMerge.TryPasswordProtectedPDF(strSecret))
        Assert.True(oMerge.TryPasswordProtectedPDF(strSecret, "pw"))
        Assert.False(oMerge.TryPasswordProtectedPDF(strSecret, "wrong"))
    End Sub

    <Fact>
    Public Sub MarkedPlainFileAndPathWithPasswordAreMerged()
        Dim strOut As String = Path.Combine(strDir, "out.pdf")

        ' A ".password" suffix is dropped to find the plain file, and "|pw" after a path supplies
        ' that file's password.
        Run({MakePdf("a.pdf", {201}), MakePdf("plain.pdf", {301}) & ".password", MakePdf("secret.pdf", {401}, "pw") & "|pw"}, strOut, "False")

        Assert.Equal({201, 301, 401}, Widths(strOut))

        ' The first entries keep their marker (no such file) or hold a password.
        Run({Path.Combine(strDir, "none.pdf.PASSWORD"), MakePdf("secret.pdf", {401}, "pw") & "|pw", MakePdf("a.pdf", {201})}, strOut, "False")
        Assert.Equal({401, 201}, Widths(strOut))
    End Sub

    <Fact>
    Public Sub AppendReplacesTheOutputWithItsPagesThenTheNewOnes()
        Dim strReport As String = MakePdf("Report.pdf", {101, 102})
        Dim strFiles As String() = {MakePdf("a.pdf", {201}), MakePdf("b.pdf", {301})}

        ' The parameters are output, print False, append True and file number 0, so the existing
        ' report's pages come first.
        Run(strFiles, strReport, "False", "True", "0")

        Assert.Equal({101, 102, 201, 301}, Widths(strReport))
        Assert.False(File.Exists(strReport & "_LockToken"))
        Assert.All(strFiles, Sub(strFile) Assert.False(File.Exists(strFile)))

        ' Four tokens: the append flag alone.
        Run({MakePdf("c.pdf", {401})}, strReport, "False", "True")
        Assert.Equal({101, 102, 201, 301, 401}, Widths(strReport))

        ' A page that can't be copied stops the append after its message boxes; nothing is lost.
        boolConfirm = True
        ' locked.pdf opens without a password but only allows printing, so its page can't be
        ' copied.
        strFiles = {MakePdf("d.pdf", {501}), MakePdf("locked.pdf", {601}, strOwnerPassword:="owner")}
        Run(strFiles, strReport, "False", "True", "0")
        ' The report keeps its earlier pages, and both inputs survive the failed append.
        Assert.Equal({101, 102, 201, 301, 401}, Widths(strReport))
        Assert.All(strFiles, Sub(strFile) Assert.True(File.Exists(strFile)))
    End Sub

    <Fact>
    Public Sub AppendWithANewFileNumberWritesBesideTheOutput()
        Dim strReport As String = MakePdf("Report.pdf", {101, 102})

        ' File number 7 writes the appended result to a new Report_*.pdf and leaves the report as
        ' it was.
        Run({MakePdf("a.pdf", {201}), MakePdf("b.pdf", {301})}, strReport, "False", "True", "7")

        Assert.Equal({101, 102}, Widths(strReport))
        Assert.Equal({101, 102, 201, 301}, Widths(Assert.Single(Directory.GetFiles(strDir, "Report_*.pdf"))))
    End Sub

    <Fact>
    Public Sub AppendGivesUpOnAHeldLockAndReplacesAStaleOne()
        Dim strReport As String = MakePdf("Report.pdf", {101})
        Dim strLock As String = strReport & "_LockToken"
        Dim strFile As String = MakePdf("a.pdf", {201})

        ' A freshly written lock token makes the append give up, so the report stays at one page.
        File.WriteAllText(strLock, "lock")
        Run({strFile}, strReport, "False", "True", "0")
        Assert.Equal({101}, Widths(strReport))

        ' Both times are set back five minutes, so the lock counts as stale and is replaced.
        File.SetCreationTime(strLock, Now.AddMinutes(-5))
        File.SetLastWriteTime(strLock, Now.AddMinutes(-5))
        Run({strFile}, strReport, "False", "True", "0")
        Assert.Equal({101, 201}, Widths(strReport))
        Assert.False(File.Exists(strLock))
    End Sub

    <Fact>
    Public Sub PrintHandsTheMergedFileToTheExporter()
        Dim strOut As String = Path.Combine(strDir, "my out.pdf")
        ' Spaces become [WS] because Run joins parameters with spaces. The exporter turns them
        ' back into spaces.
        Dim strParam As String = Replace(strOut, " ", "[WS]")

        Run({MakePdf("a.pdf", {201}), MakePdf("b.pdf", {301})}, strParam, "True")
        Assert.True(ExporterLogged("file: " & strOut))

        ' The fourth parameter names the processor, with its space also sent as [WS].
        Run({MakePdf("a.pdf", {201}), MakePdf("b.pdf", {301})}, strParam, "True", "False", "0", "/usr/bin/lp[WS]x")
        Assert.True(ExporterLogged("processor: /usr/bin/lp x" & vbTab & "file: " & strOut))
    End Sub
End Class
