''' <summary>
''' Splash form with no code; MainWnd's SplashTimer hides it.
''' </summary>
Public Class SplashScreen

End Class
