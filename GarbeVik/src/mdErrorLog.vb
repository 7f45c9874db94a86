Imports System.IO
Imports System.IO.StreamWriter

Module mdErrorLog
    Private glbAppStartupPath As String = System.Environment.CurrentDirectory

    ''' <summary>
    ''' Appends one titled entry to GARBEVIKLOG.txt in the directory that was current when the
    ''' module was first used.
    ''' </summary>
    Public Sub WriteToErrorLog(ByVal strMSG As String, ByVal strTrace As String, ByVal strTitleFunction As String)
        Dim objFSInput As FileInfo
        Dim objFStream1 As FileStream
        Dim objFStream2 As FileStream
        Dim objStreamWriter1 As StreamWriter
        Dim objStreamWriter2 As StreamWriter
        ' Every failure is swallowed, so logging never throws to its caller.
        Try
            objFSInput = New FileInfo(glbAppStartupPath & "\GARBEVIKLOG.txt")

            ' Deleting the log above 10,000,000 bytes restarts it instead of letting it grow
            ' without limit.
            If (objFSInput.Exists AndAlso (objFSInput.Length > 10000000)) Then
                objFSInput.Delete()
            End If
            'open file to empty
            objFStream1 = New FileStream(glbAppStartupPath & "\GARBEVIKLOG.txt", FileMode.OpenOrCreate, FileAccess.ReadWrite)
            ' OpenOrCreate only ensures the file exists. Existing content is kept.
            objStreamWriter1 = New StreamWriter(objFStream1)
            objStreamWriter1.Close()
            objFStream1.Close()

            'open file to write
            objFStream2 = New FileStream(glbAppStartupPath & "\GARBEVIKLOG.txt", FileMode.Append, FileAccess.Write)
            objStreamWriter2 = New StreamWriter(objFStream2)
            objStreamWriter2.Write("#Title: " & strTitleFunction & vbNewLine)
            objStreamWriter2.Write("#Message: " & strMSG & vbNewLine)
            objStreamWriter2.Write("#StackTrace: " & strTrace & vbNewLine)
            objStreamWriter2.Write("#Date/Time: " & DateTime.Now.ToString & vbNewLine)
            objStreamWriter2.Write("================================================" & vbNewLine)

            objStreamWriter2.Close()
            objFStream2.Close()

        Catch Exp As Exception
            'Skip error
        Finally
            ' A write that failed partway leaves the file open; it is closed so later entries can open it.
            Try : objFStream2.Close() : Catch : End Try
            objFStream2 = Nothing
            objFStream1 = Nothing
            objFSInput = Nothing
        End Try
    End Sub
End Module
