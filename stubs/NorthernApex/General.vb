' Replacement of the maker's general library parts (status texts, logger, message box): only the members the program calls.
Namespace NorthernApex
    Public Module AppletStatus
        Public Const cAPPLET_OK As String = "OK"
        Public Const cAPPLET_RUNNING As String = "RUNNING"
        Public Const cNOT_AVAILABLE As String = "UNAVAILABLE"
    End Module
End Namespace

Namespace NorthernApex.Logger
    Public Enum LogLevel
        Info
        Warning
        [Error]
    End Enum

    ' One timestamped line per message on the console. Arguments the format has no placeholder for are
    ' appended; a format that does not fit its arguments never throws.
    Public Class AppLogger
        Public Shared Sub LogMsg(Level As LogLevel, Format As String, ParamArray Args As Object())
            LogMsgUncond(Level, Format, Args)
        End Sub

        Public Shared Sub LogMsgUncond(Level As LogLevel, Format As String, ParamArray Args As Object())
            Dim Msg As String
            Try
                Msg = String.Format(Format, Args)
                If Args.Length > 0 AndAlso Not Format.Contains("{") Then Msg &= " " & String.Join(" ", Args)
            Catch ex As Exception
                Msg = Format & " " & If(Args Is Nothing, "", String.Join(" ", Args))
            End Try
            Console.WriteLine("{0:yyyy-MM-dd HH:mm:ss.fff} {1}: {2}", DateTime.Now, Level, Msg)
        End Sub
    End Class
End Namespace

Namespace NorthernApex.Windows.Forms
    Public Class BigMessageBox
        Public Shared Function Show(Text As String, Optional Caption As String = "", Optional Buttons As MessageBoxButtons = MessageBoxButtons.OK, Optional Icon As MessageBoxIcon = MessageBoxIcon.None, Optional DefaultButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1) As DialogResult
            Return MessageBox.Show(Text, Caption, Buttons, Icon, DefaultButton)
        End Function
    End Class
End Namespace
