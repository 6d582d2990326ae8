' Stand-in for the document exporter (DOCUMENTPROCESSOR in src/mMain.vb), another program that prints or
' exports the merged document. It prints nothing: it appends one line per request to a .log file beside itself.
' Its arguments are the file to print, or the processor then the file, each with spaces sent as [WS].
Module Exporter

    Sub Main(ByVal args As String())
        Dim strLine As String = "file: " & Replace(args(args.Length - 1), "[WS]", " ")

        If args.Length > 1 Then
            strLine = "processor: " & Replace(args(0), "[WS]", " ") & vbTab & strLine
        End If
        System.IO.File.AppendAllText(System.IO.Path.ChangeExtension(System.Reflection.Assembly.GetExecutingAssembly().Location, ".log"), strLine & vbCrLf)
    End Sub
End Module
