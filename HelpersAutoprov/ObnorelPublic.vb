Imports System.IO

Namespace Global.ObnorelPublic
    Public Class HelpersObnorelPublic
        Public Class Log
            ''' <summary>
            ''' Appends one entry (date and time, title, message) to the file, creating the file
            ''' when it is missing.
            ''' </summary>
            Public Shared Sub WriteLine(ByVal logFilePath As String, ByVal title As String, ByVal message As String)
                File.AppendAllText(logFilePath, String.Format("{0:yyyy-MM-dd HH:mm:ss}{1}{2}{1}{3}{4}", Now, vbTab, title, message, Environment.NewLine))
            End Sub
        End Class
    End Class

    Public Class Enums
        ''' <summary>Why a license validation registered or unregistered a computer.</summary>
        Public Enum RegUnregReason
            None = 0
            InvalidLicenseKey
            ComputerIDMismatch
            SchemeGUIDMismatch
        End Enum
    End Class
End Namespace
