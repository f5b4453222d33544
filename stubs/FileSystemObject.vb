' Stand-in for the Windows Script runtime's Scripting.FileSystemObject, which CreateObject finds
' by its ProgId: CreateTextFile gives back a writer whose WriteLine and Close Form1 calls, and it
' writes UTF-8, as the file's XML declaration says.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

<ProgId("Scripting.FileSystemObject")>
Public Class FileSystemObject

    Public Function CreateTextFile(fileName As String, overwrite As Boolean) As StreamWriter
        Return New StreamWriter(New FileStream(fileName, If(overwrite, FileMode.Create, FileMode.CreateNew)), New UTF8Encoding(False))
    End Function

End Class
