Option Strict On
Option Explicit On


<Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
 Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
Friend Module AppSettings

    Friend Function Settings() As My.MySettings
        Return My.MySettings.Default
    End Function
End Module
