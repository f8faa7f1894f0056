' Appends one timestamped line per call to Log.txt in the application's startup folder, opening
' the file for append and closing it each time; any error while writing is caught and dropped, so
' logging raises nothing to the caller.
Imports System.IO
Imports System.Data.SqlClient
Imports SAPbobsCOM

Public Class Log

    Public Shared Sub LogError(ByVal pSource As String, ByVal pEx As Exception)
        Try
            Dim mLogStreamWriter As StreamWriter
            mLogStreamWriter = New StreamWriter(Application.StartupPath & "\Log.txt", True)
            Dim vEvent As String
            ' After the EXCEPTION marker the fields are tab-separated: time, pSource, the
            ' exception's own Source, message and stack trace.
            vEvent = "EXCEPTION  " & Now & vbTab & pSource & vbTab & pEx.Source & vbTab & pEx.Message & vbTab & pEx.StackTrace
            mLogStreamWriter.WriteLine(vEvent)
            mLogStreamWriter.Close()
        Catch ex As Exception

        End Try
    End Sub

    Public Shared Sub LogData(ByVal pData As String)
        Try
            Dim mLogStreamWriter As StreamWriter
            mLogStreamWriter = New StreamWriter(Application.StartupPath & "\Log.txt", True)
            Dim vEvent As String

            vEvent = Now & vbTab & pData

            mLogStreamWriter.WriteLine(vEvent)
            mLogStreamWriter.Close()
        Catch ex As Exception

        End Try
    End Sub


End Class
