Imports System.IO
Imports System.Web
Imports System.Web.UI

Namespace Cylaza.Mediware.CAS
    'Common functions of the pages: error log and client scripts
    Public Class GenFunction

        'Appends the message and the exception to the application's log file
        Public Sub AddToLogFile(ByVal sMessage As String, ByVal ex As Exception, ByVal sUserCode As String, ByVal sPageName As String)
            Dim sLogFile As String = Path.Combine(HttpRuntime.AppDomainAppPath, "App_Data", "ErrorLog.txt")
            Directory.CreateDirectory(Path.GetDirectoryName(sLogFile))
            File.AppendAllText(sLogFile, Date.Now.ToString("dd/MM/yyyy HH:mm:ss") & " " & sUserCode & " " & sPageName & " " & sMessage & Environment.NewLine & Convert.ToString(ex) & Environment.NewLine)
        End Sub

        'Runs the script in the browser after the page, or the UpdatePanel postback, has loaded
        '(every caller passes False for the flag, whose meaning the callers don't show; it is not used)
        Public Sub RunScript(ByVal objPage As Page, ByVal sScript As String, ByVal bFlag As Boolean)
            ScriptManager.RegisterStartupScript(objPage, objPage.GetType(), sScript, sScript, True)
        End Sub

    End Class
End Namespace
