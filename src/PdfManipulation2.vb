Option Strict Off
Option Explicit On
Imports iTextSharp.text.pdf

Public Class PdfManipulation2

    ''' <summary>
    ''' True when the PDF at strPath opens with strPassword (none given: with no password).
    ''' </summary>
    Public Function TryPasswordProtectedPDF(ByVal strPath As String, Optional ByVal strPassword As String = "") As Boolean
        On Error GoTo ProcError
        Dim reader As PdfReader

        If strPassword = "" Then
            reader = New PdfReader(strPath)
        Else
            reader = New PdfReader(strPath, System.Text.Encoding.ASCII.GetBytes(strPassword))
        End If
        reader.Close()
        Return True

ProcError:
        Return False
    End Function
End Class
