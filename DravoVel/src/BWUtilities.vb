Namespace Global.BWUtilities
    ''' <summary>Facts about the Windows installation that MyInstaller needs.</summary>
    Public NotInheritable Class Win32
        Private Sub New()
        End Sub

        Public Shared Function Is64BitWindows() As Boolean
            Return Environment.Is64BitOperatingSystem
        End Function
    End Class
End Namespace
