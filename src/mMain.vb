' Merges or appends PDF files named on the command line into one output PDF, and can then start a
' document-processor program on the result. Main decodes the space-separated arguments and turns
' entries marked ".PASSWORD" into plain paths or "path|password" form by prompting the user. It
' then hands the list to MergePdfFiles, which writes a fresh output, or to AppendPdfFiles, which
' copies the existing output and the new files into a temp file under a lock file and moves it
' into place. Both place pages with the same rotation-aware transform, which AddPDFFile holds for
' appending. Spaces inside arguments travel as "[WS]", encoded and decoded by the two helper
' functions, and source files are deleted once a run completes.
Option Strict Off
Option Explicit On
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.html

Module mMain


    ''' <summary>
    ''' Program file name looked for in this executable's startup folder; when it is absent,
    ''' printing is skipped without a message.
    ''' </summary>
    Private Const DOCUMENTPROCESSOR As String = "ELREVANDocumentExporter.exe"
    ''' <summary>
    ''' Suffix added to the full output path to form the lock file name, e.g. "C:\out\a.pdf" gives
    ''' "C:\out\a.pdf_LockToken".
    ''' </summary>
    Private Const LOCK_FILE As String = "_LockToken"
    Sub Main()
        On Error GoTo ProcError
        Dim strFileList As String = ""
        Dim strParam As String = ""
        Dim boolPrint As Boolean
        Dim boolAppend As Boolean

        Dim intNewFile As Integer = 0
        ' Command() is the raw argument string; tokens are split on single spaces, so any space
        ' inside a value must arrive encoded as [WS].
        strParam = Command()

        If strParam = "" Then Exit Sub
        Dim strArr As String()
        strArr = Split(strParam, " ")
        Dim tmpProcessor As String = ""
        Dim oMerge As New PdfManipulation2

        ' Tokens 0 to 2 are required: the CR LF separated file list, the output path and the print
        ' flag; with fewer tokens the index error goes to ProcError and only a message is shown.
        strFileList = GetDecodeToFriendlyString(strArr(0))
        strParam = GetDecodeToFriendlyString(strArr(1))
        boolPrint = CBool(strArr(2))

        ' Tokens 3 to 5 are optional: append flag, new-file number and processor path; one that is
        ' missing or cannot be converted keeps its default of False, 0 or "".
        On Error Resume Next
        If UBound(strArr) >= 3 Then
            boolAppend = CBool(strArr(3))
        End If

        If UBound(strArr) >= 4 Then
            On Error Resume Next
            intNewFile = CInt(strArr(4))
            Err.Clear()

            On Error Resume Next
            tmpProcessor = GetDecodeToFriendlyString(strArr(5))
            Err.Clear()
        End If

        Dim ifSuccessful As Boolean = False

        Dim strFiles As String()
        strFiles = Split(strFileList, vbCrLf)
        Dim counter As Long = 0
        Dim strFile As String
        Dim strInputPassword As String = ""
        Dim strPwdProtFiles As String

        ' counter tracks the index of strFile so a resolved entry can be written back into
        ' strFiles in place.
        For Each strFile In strFiles

            ' The marker is removed case-insensitively. If the file opens without a password, the
            ' plain path replaces the entry; otherwise a password that works is stored as
            ' "path|password". If the file is missing, the prompt is cancelled or the password
            ' fails, the entry keeps its marker and names no file, so both merge functions skip
            ' it.
            If InStr(UCase(strFile), ".PASSWORD") > 0 Then
                strPwdProtFiles = Replace(strFile, ".PASSWORD", "", Compare:=CompareMethod.Text)
                If My.Computer.FileSystem.FileExists(strPwdProtFiles) Then
                    If oMerge.TryPasswordProtectedPDF(strPwdProtFiles) = False Then
                        strInputPassword = InputBox("File '" + My.Computer.FileSystem.GetName(strPwdProtFiles) + "' requires a password to open. Please enter here!", "Enter Password")
                        If strInputPassword <> "" Then
                            If oMerge.TryPasswordProtectedPDF(strPwdProtFiles, strInputPassword) Then
                                strFiles(counter) = strPwdProtFiles + "|" + strInputPassword
                            Else
                                MsgBox("Invalid Password!" & vbCrLf & "'" + My.Computer.FileSystem.GetName(strPwdProtFiles) + "' will be skipped!", MsgBoxStyle.Critical)
                            End If
                        End If
                    Else
                        strFiles(counter) = strPwdProtFiles
                    End If
                End If
            End If

            counter += 1
        Next

        If boolAppend Then

            ' A new-file number of 0 replaces the existing output; any other value writes beside it
            ' under a new name.
            ifSuccessful = AppendPdfFiles(strFiles, strParam, intNewFile)
        Else

            ifSuccessful = MergePdfFiles(strFiles, strParam)
        End If

        ' The processor is started only after a merge or append reports success.
        If ifSuccessful Then
            If boolPrint Then
                ' fncClearEndSlash keeps the separator from being doubled when the startup path
                ' already ends in a slash.
                Dim strProgramPath As String = fncClearEndSlash(Application.StartupPath) + IO.Path.DirectorySeparatorChar + DOCUMENTPROCESSOR

                If My.Computer.FileSystem.FileExists(strProgramPath) Then
                    Dim tmpParameter As String = ""

                    ' The program gets the output path alone, or the processor path and the output
                    ' path joined by CR LF, each with spaces encoded as [WS].
                    If tmpProcessor = "" Then
                        tmpParameter = GetFriendlyCommandParameterString(strParam)
                    Else
                        tmpParameter = GetFriendlyCommandParameterString(tmpProcessor) & vbCrLf & GetFriendlyCommandParameterString(strParam)
                    End If

                    System.Diagnostics.Process.Start(strProgramPath, tmpParameter)
                End If
            End If

        End If


        Exit Sub
ProcError:
        MsgBox(Err.Number & vbCrLf & Err.Description & vbCrLf & vbCrLf & "Line Number:" & Erl())
    End Sub
    ''' <summary>
    ''' Encodes every space as [WS] so the value survives the space-split command line, e.g. "C:\My
    ''' Files\a.pdf" becomes "C:\My[WS]Files\a.pdf"; GetDecodeToFriendlyString reverses it.
    ''' </summary>
    Public Function GetFriendlyCommandParameterString(ByVal strParameter As String) As String
        Dim strReturn As String

        strReturn = Replace(strParameter, " ", "[WS]")


        GetFriendlyCommandParameterString = strReturn
    End Function

    ''' <summary>
    ''' Removes one trailing "/" or "\" only, so "C:\app\\" becomes "C:\app\"; an empty string comes
    ''' back empty.
    ''' </summary>
    Public Function fncClearEndSlash(ByVal strPath As String) As String
        On Error Resume Next
        If Right(strPath, 1) = "/" Or Right(strPath, 1) = "\" Then
            fncClearEndSlash = Left(strPath, Len(strPath) - 1)
        Else
            fncClearEndSlash = strPath
        End If
        Err.Clear()
    End Function

    Public Function GetDecodeToFriendlyString(ByVal strParameter As String) As String
        Dim strReturn As String

        strReturn = Replace(strParameter, "[WS]", " ")
        GetDecodeToFriendlyString = strReturn
    End Function

    ''' <summary>
    ''' Rebuilds outputPath from its own pages followed by every readable entry of NewpdfFiles. The
    ''' output must already exist, since it is opened as the first reader. Returns False when the
    ''' lock cannot be taken within about 60 seconds or when any step raises an error.
    ''' </summary>
    Public Function AppendPdfFiles(ByVal NewpdfFiles As String(), ByVal outputPath As String, ByVal NewFile As Integer) As Boolean
        On Error GoTo ProcError
        Dim ifSuccesful As Boolean = False
        Dim tmpCounter As Integer = 0
        Dim filecheck As Integer = 0
        Dim fileName As String = String.Empty
        Dim reader As PdfReader = Nothing
        Dim n As Integer = 0
        Dim document As Document = Nothing
        Dim writer As PdfWriter = Nothing
        Dim cb As PdfContentByte = Nothing
        Dim strLockFile As String = ""

        Dim boolLock As Boolean = False
        Dim tickStart As Date
        Dim tmpfileinfo As System.IO.FileInfo
        Dim strTmpPath As String

        ' GetTempFileName creates the file; the FileStream below opens it with FileMode.Create,
        ' which truncates it before writing.
        strTmpPath = My.Computer.FileSystem.GetTempFileName

        tmpCounter = NewpdfFiles.Length    'We need to know how many pdfFiles to merge

        If tmpCounter > 0 Then
            tickStart = DateAndTime.Now

            fileName = outputPath
            ' The lock file guards outputPath while the temp copy is built and moved, so appends
            ' to the same output take turns.
            strLockFile = fileName & LOCK_FILE
' Retry loop: take the lock if it is free, take it over if it is two minutes old, otherwise wait
' 500 ms and try again.
TryAgain:
            If Not My.Computer.FileSystem.FileExists(strLockFile) Then
                My.Computer.FileSystem.WriteAllText(strLockFile, "lock", False)
                boolLock = True
                GoTo outofLoop
            End If

            'should the lock file be more than 2 minutes, there must be something wrong. Delete this lock and force a lock instead
            On Error Resume Next
            ' If the lock file's details cannot be read, the error is cleared and the loop goes on
            ' to the timeout check and the wait.
            tmpfileinfo = My.Computer.FileSystem.GetFileInfo(strLockFile)
            If Err.Number = 0 Then
                On Error GoTo ProcError
                ' DateDiff with Minute counts minute boundaries crossed, so a lock created at
                ' 10:00:59 already counts as 2 at 10:02:00, about 61 seconds later.
                If Math.Abs(DateDiff(DateInterval.Minute, tmpfileinfo.CreationTime, DateAndTime.Now)) >= 2 Then
                    On Error Resume Next
                    My.Computer.FileSystem.DeleteFile(strLockFile)
                    Err.Clear()
                    On Error GoTo ProcError
                    My.Computer.FileSystem.WriteAllText(strLockFile, "lock", False)
                    boolLock = True
                    GoTo outofLoop
                Else
                    boolLock = False
                End If

            Else
                Err.Clear()
            End If

            'if the file couldn't be written after about 60seconds, then there's something wrong... 
            'just exit out of this routine to prevent infinite looping
            If Math.Abs(DateDiff(DateInterval.Second, DateAndTime.Now, tickStart)) >= 60 Then
                Exit Function
            End If

            System.Threading.Thread.Sleep(500)
            GoTo TryAgain
outofLoop:

            If boolLock Then
                ' The first page of the existing output and 18-point margins set up the new
                ' document; AddPDFFile then resets the size for each page.
                reader = New PdfReader(fileName)
                n = reader.NumberOfPages

                document = New Document(reader.GetPageSizeWithRotation(1), 18, 18, 18, 18)
                writer = PdfWriter.GetInstance(document, New System.IO.FileStream(strTmpPath, System.IO.FileMode.Create))

                With document
                    .AddAuthor("Document Exporter")
                    .AddCreationDate()
                    .AddCreator("Document Exporter")
                    .AddSubject("Merged documents from Outlook items")
                    .AddTitle(System.IO.Path.GetFileNameWithoutExtension(outputPath))
                    .AddKeywords("Report, Merged PDF")
                    .Open()
                End With

                ' Pages are drawn straight onto the writer's direct content at fixed coordinates,
                ' so the margins do not shift them.
                cb = writer.DirectContent

                'write the 1st pdf file into the tmp file
                AddPDFFile(document, reader, writer, cb, n)

                Dim strTempPassword As String = ""
                Dim encoding As System.Text.Encoding = System.Text.Encoding.ASCII
                Dim bytePwd() As Byte = Nothing
                Dim strTmpFile As String()

                'add the rest of files onto the above tmp pdf file.
                Dim boolSuccessful As Boolean

                While filecheck < tmpCounter
                    boolSuccessful = True
                    fileName = NewpdfFiles(filecheck)

                    ' An entry that is not a file on disk but holds "|" is read as the
                    ' "path|password" form built in Main; any other missing entry is skipped and
                    ' the loop goes on.
                    If Not My.Computer.FileSystem.FileExists(fileName) Then
                        If InStr(fileName, "|") > 0 Then
                            strTmpFile = Split(fileName, "|")
                            fileName = strTmpFile(0)
                            strTempPassword = strTmpFile(1)
                            bytePwd = encoding.GetBytes(strTempPassword)
                            ' The password is passed to PdfReader as its ASCII bytes.
                            reader = New PdfReader(fileName, bytePwd)
                        Else
                            boolSuccessful = False
                        End If
                    Else
                        reader = New PdfReader(fileName)
                    End If

                    If boolSuccessful Then
                        n = reader.NumberOfPages
                        AddPDFFile(document, reader, writer, cb, n)
                    End If

                    filecheck += 1
                End While

                document.Close()
                ifSuccesful = True
            End If

            If ifSuccesful Then
                If My.Computer.FileSystem.FileExists(strTmpPath) Then

                    ' With NewFile 0 the old output goes to the recycle bin and the temp file
                    ' takes its name.
                    If NewFile = 0 Then
                        Microsoft.VisualBasic.FileIO.FileSystem.DeleteFile(outputPath, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin)
                    Else
                        'add random number into the file name
                        outputPath = Left(outputPath, Len(outputPath) - 4)
                        outputPath = outputPath & "_" & GetRandom(100, 999) & ".pdf"
                    End If

                    My.Computer.FileSystem.MoveFile(strTmpPath, outputPath)
                End If

                On Error Resume Next
                ' The lock is removed only on this path; after a jump to ProcError the lock file
                ' stays until a later call takes it over as two minutes old.
                My.Computer.FileSystem.DeleteFile(strLockFile)
                Err.Clear()
            End If

            ' Every entry is deleted, skipped ones included; an entry still in "path|password" or
            ' marker form names no file, so its delete fails quietly and that source stays.
            For Each fileName In NewpdfFiles
                'accepted file paths: absolute file path or file path converted with friendly command - [WS] for any white spaces
                On Error Resume Next
                My.Computer.FileSystem.DeleteFile(fileName)
                Err.Clear()
            Next

        End If
        Return ifSuccesful

Exit_Loop:
        Exit Function
ProcError:
        MsgBox(Err.Number & vbCrLf & Err.Description & vbCrLf & vbCrLf & "Line Number:" & Erl() & vbCrLf & "In Function: AppendPdfFiles", MsgBoxStyle.OkOnly)
        Return False
    End Function

    ''' <summary>
    ''' Randomize reseeds from the system timer on each call; the result runs from Lowerbound to
    ''' Upperbound - 1, e.g. Rnd() = 0.5 with 100 and 999 gives Int(899 * 0.5 + 100) = 549. Without
    ''' an As clause the return type is Object.
    ''' </summary>
    Public Function GetRandom(ByVal Lowerbound As Long, ByVal Upperbound As Long)
        Randomize()

        Return Int((Upperbound - Lowerbound) * Rnd() + Lowerbound)
    End Function

    ''' <summary>
    ''' Adds pages 1 to pageCount of reader as new pages of pdfDoc, drawn through cb, which must be
    ''' writer's direct content for an open pdfDoc.
    ''' </summary>
    Public Sub AddPDFFile(ByRef pdfDoc As Document, ByRef reader As PdfReader, ByRef writer As PdfWriter, ByRef cb As PdfContentByte, ByVal pageCount As Integer)
        On Error GoTo ProcError

        Dim int_page As Integer = 0
        Dim imported As PdfImportedPage = Nothing
        Dim rotation As Integer = 0

        'write the pdf file into the tmp file
        While int_page < pageCount
            int_page += 1
            ' The size is set before NewPage so that the new page takes the rotated size of its
            ' source page.
            pdfDoc.SetPageSize(reader.GetPageSizeWithRotation(int_page))
            pdfDoc.NewPage()
            imported = writer.GetImportedPage(reader, int_page)
            rotation = reader.GetPageRotation(int_page)

            ' Rotation 90 lays the content onto a landscape page: a 612 x 792 page has rotated
            ' size 792 x 612, and the matrix maps (x, y) to (y, 612 - x), so source point (0, 792)
            ' lands at (792, 612). Any rotation other than 90 or 270, 180 included, is drawn with
            ' the identity matrix.
            If rotation = 90 Then
                cb.AddTemplate(imported, 0, -1.0F, 1.0F, 0, 0, reader.GetPageSizeWithRotation(int_page).Height)
            ElseIf rotation = 270 Then
                cb.AddTemplate(imported, 0, 1.0F, -1.0F, 0, reader.GetPageSizeWithRotation(int_page).Width + 60, -30)
            Else
                cb.AddTemplate(imported, 1.0F, 0, 0, 1.0F, 0, 0)
            End If
        End While
ProcOut:

        Exit Sub
ProcError:
        ' The error is shown, then raised again so that the caller stops and keeps its files.
        MsgBox(Err.Number & vbCrLf & Err.Description & vbCrLf & vbCrLf & "Line Number:" & Erl() & vbCrLf & "In Function: AddPDFFile")
        Err.Raise(Err.Number, , Err.Description)
    End Sub

    ''' <summary>
    ''' Writes all readable entries of pdfFiles, in order, into a new file at outputPath; the
    ''' sources are deleted only when the document has closed without error.
    ''' </summary>
    Public Function MergePdfFiles(ByVal pdfFiles As String(), ByVal outputPath As String) As Boolean
        On Error GoTo ProcError

        Dim ifSuccesful As Boolean = False
        Dim tmpCounter As Integer = 0
        Dim tmplCounter As Integer = 0
        Dim int_page As Integer = 0
        Dim fileName As String = String.Empty
        Dim reader As PdfReader = Nothing
        Dim n As Integer = 0
        Dim document As Document = Nothing
        Dim writer As PdfWriter = Nothing
        Dim cb As PdfContentByte = Nothing
        Dim imported As PdfImportedPage = Nothing
        Dim rotation As Integer = 0

        'password settings
        Dim strTempPassword As String = ""
        Dim encoding As System.Text.Encoding = System.Text.Encoding.ASCII
        Dim bytePwd() As Byte = Nothing
        Dim boolSuccessful As Boolean

        tmpCounter = pdfFiles.Length

        ' With one entry or none nothing is written, False is returned and the inputs stay.
        If tmpCounter > 1 Then  'we require more than one file to perform a merge
            ' Leading entries that name no file are skipped as later ones are; the last one is
            ' opened all the same.
            While tmplCounter < tmpCounter - 1 And Not My.Computer.FileSystem.FileExists(pdfFiles(tmplCounter)) And InStr(pdfFiles(tmplCounter), "|") = 0
                tmplCounter += 1
            End While
            ' Example: for "gone.pdf", "a.pdf", "b.pdf" with gone.pdf missing, the loop above
            ' stops at index 1, so a.pdf supplies the first page size and the first pages.
            fileName = pdfFiles(tmplCounter)
            If Not My.Computer.FileSystem.FileExists(fileName) And InStr(fileName, "|") > 0 Then
                ' An entry in "path|password" form is opened with the password as ASCII bytes.
                reader = New PdfReader(Split(fileName, "|")(0), encoding.GetBytes(Split(fileName, "|")(1)))
            Else
                reader = New PdfReader(fileName)
            End If
            n = reader.NumberOfPages

            ' step 1: creation of a document-object
            document = New Document(reader.GetPageSizeWithRotation(1), 18, 18, 18, 18)

            ' FileMode.Create truncates any existing file at outputPath before the merged pages
            ' are written.
            writer = PdfWriter.GetInstance(document, New System.IO.FileStream(outputPath, System.IO.FileMode.Create))

            ' step 3: we open the document
            With document
                .AddAuthor("Document Exporter")
                .AddCreationDate()
                .AddCreator("Document Exporter")
                .AddSubject("Merged documents from Outlook items")
                .AddTitle(System.IO.Path.GetFileNameWithoutExtension(outputPath))
                .AddKeywords("Report, Merged PDF, " & System.IO.Path.GetFileName(outputPath))
                .Open()
            End With

            cb = writer.DirectContent
            ' Each pass writes the n pages of the current reader, then opens the next entry; an
            ' unusable entry sets n to 0, so its pass writes nothing and the loop moves on.
            While tmplCounter < tmpCounter
                int_page = 0
                While int_page < n
                    int_page += 1

                    document.SetPageSize(reader.GetPageSizeWithRotation(int_page))
                    document.NewPage()
                    imported = writer.GetImportedPage(reader, int_page)
                    rotation = reader.GetPageRotation(int_page)

                    ' Same page placement as in AddPDFFile, repeated inline for the pages of each
                    ' reader.
                    If rotation = 90 Then
                        cb.AddTemplate(imported, 0, -1.0F, 1.0F, 0, 0, reader.GetPageSizeWithRotation(int_page).Height)
                    ElseIf rotation = 270 Then
                        cb.AddTemplate(imported, 0, 1.0F, -1.0F, 0, reader.GetPageSizeWithRotation(int_page).Width + 60, -30)
                    Else
                        cb.AddTemplate(imported, 1.0F, 0, 0, 1.0F, 0, 0)
                    End If
                End While

                boolSuccessful = True
                tmplCounter += 1

                If tmplCounter < tmpCounter Then
                    fileName = pdfFiles(tmplCounter)
                    If Not My.Computer.FileSystem.FileExists(fileName) Then
                        If InStr(fileName, "|") > 0 Then
                            Dim strTmpFile = Split(fileName, "|")
                            fileName = strTmpFile(0)
                            strTempPassword = strTmpFile(1)
                            bytePwd = encoding.GetBytes(strTempPassword)
                            reader = New PdfReader(fileName, bytePwd)
                        Else
                            boolSuccessful = False
                        End If

                    Else
                        reader = New PdfReader(fileName)
                    End If

                    If boolSuccessful Then
                        n = reader.NumberOfPages
                    Else
                        n = 0
                    End If
                End If

            End While

            document.Close() 'NOTES: this step will close the doc object and remove object from memory. It can't be used after this point
            ifSuccesful = True
        End If

        ' When no merge ran, the inputs are left on disk.
        If Not ifSuccesful Then Return ifSuccesful
        For Each fileName In pdfFiles
            'accepted file paths: absolute file path or file path converted with friendly command - [WS] for any white spaces
            On Error Resume Next
            My.Computer.FileSystem.DeleteFile(fileName)
            Err.Clear()
        Next


        Return ifSuccesful

ProcExit:
        Exit Function
ProcError:
        ' ifSuccesful is still False whenever an error reaches here, because it is set True only
        ' after the document has closed, and the deletions that follow run under Resume Next.
        MsgBox(Err.Number & vbCrLf & Err.Description & vbCrLf & vbCrLf & "Line Number:" & Erl() & vbCrLf & "In Function: MergePdfFiles", MsgBoxStyle.OkOnly)
        Return ifSuccesful
    End Function
End Module
