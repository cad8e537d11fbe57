' Reports unexpected exceptions and appends debug text to files in the application's base
' directory. HandleException builds a message from the time, exception message, caller-supplied
' module name and throwing method, appends it with the stack trace to the log file, then shows it
' in a warning message box. WriteToDebugFile appends one line to a separate file and swallows any
' error.
Option Strict On
Option Explicit On

Imports Microsoft.VisualBasic
Imports System.IO
Imports System.Reflection

Module fmpUnexpectedExceptionHandler

    Public g_ExceptionLogFileName As String = System.AppDomain.CurrentDomain.BaseDirectory & "FMPLibA.log"

    Friend Sub HandleException(ByVal strModule As String, ByVal e As Exception)
        Dim sw As StreamWriter

        Try
            Dim strMsg As String = _
                    "Timestamp: " & Now() & vbCrLf & _
                    "Exception: " & e.Message & vbCrLf & _
                    "Module: " & strModule & vbCrLf & _
                    "Method: " & e.TargetSite.Name & vbCrLf
            Dim exeVersion As Version = Assembly.GetExecutingAssembly.GetName.Version
            Dim strTitle As String = "Unexpected Exception. " & _
                        "Version " & exeVersion.Major & "." & _
                        exeVersion.Minor & "." & Format(exeVersion.Revision, "0000")
            ' A log that can't be written is passed over, so the message box still shows the error.
            Try
                sw = New StreamWriter(g_ExceptionLogFileName, True)
                Dim strEx As String = strMsg & "Stack: " & e.StackTrace & vbCrLf
                sw.WriteLine(strEx)
                sw.Flush()
                sw.Close()
            Catch
            End Try
            ' The message box shows the message without the stack trace, which goes only to the
            ' log.
            System.Windows.Forms.MessageBox.Show(strMsg, strTitle, _
                    System.Windows.Forms.MessageBoxButtons.OK, _
                    System.Windows.Forms.MessageBoxIcon.Warning)
        Finally
            If sw IsNot Nothing Then sw.Close()
        End Try
    End Sub

    Public Sub WriteToDebugFile(ByVal text As String)
        Dim strFN As String
        Dim sw As StreamWriter

        Try
            strFN = System.AppDomain.CurrentDomain.BaseDirectory & "Turn.dbg"
            sw = New StreamWriter(strFN, True)
            sw.WriteLine(text)
            sw.Flush()
            sw.Close()
        Catch
        Finally
            If sw IsNot Nothing Then sw.Close()
        End Try
    End Sub


End Module
