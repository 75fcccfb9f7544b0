''' <summary>
''' The service's settings, kept as appSettings in its own config file beside the exe
''' (BWReportsSvc.exe.config). The agent's Save* methods write them.
''' </summary>
Friend Class Configuration

    ''' <summary>
    ''' Open fills this once and nothing resets it. Edits made to the file by other means after the
    ''' first read stay unseen until the process restarts.
    ''' </summary>
    Private Shared s_Config As Global.System.Configuration.Configuration

    ''' <summary>The file is read once; SaveSettings keeps this copy and the file in step.</summary>
    Private Shared Function Open() As Global.System.Configuration.Configuration
        ' Open takes no lock itself. Both callers invoke it inside SyncLock
        ' GetType(Configuration), which serializes the one-time load.
        If s_Config Is Nothing Then
            Dim map As New Global.System.Configuration.ExeConfigurationFileMap()
            map.ExeConfigFilename = GetType(Configuration).Assembly.Location & ".config"
            s_Config = Global.System.Configuration.ConfigurationManager.OpenMappedExeConfiguration(map, Global.System.Configuration.ConfigurationUserLevel.None)
        End If
        Return s_Config
    End Function

    Friend Shared Function GetSetting(ByVal Name As String) As String
        SyncLock GetType(Configuration)
            Dim element As Global.System.Configuration.KeyValueConfigurationElement = Open().AppSettings.Settings(Name)
            ' A missing key gives "", never Nothing, which is why callers such as IsConfigured
            ' test against "".
            If element Is Nothing Then Return ""
            Return element.Value
        End SyncLock
    End Function

    ''' <summary>Takes name, value pairs; a value of Nothing keeps the stored one.</summary>
    Friend Shared Sub SaveSettings(ByVal NamesAndValues() As String)
        SyncLock GetType(Configuration)
            Dim config As Global.System.Configuration.Configuration = Open()
            ' Step 2 walks name, value pairs, so the array length must be even. With an odd
            ' length, NamesAndValues(i + 1) runs past the end on the last name.
            For i As Integer = 0 To NamesAndValues.Length - 1 Step 2
                If NamesAndValues(i + 1) Is Nothing Then Continue For
                ' Add on an existing key appends the new value to the old one, separated by a
                ' comma, so the old entry is removed first to replace it.
                config.AppSettings.Settings.Remove(NamesAndValues(i))
                config.AppSettings.Settings.Add(NamesAndValues(i), NamesAndValues(i + 1))
            Next
            ' Only changed sections are written, and s_Config stays the in-memory copy that later
            ' GetSetting calls read.
            config.Save(Global.System.Configuration.ConfigurationSaveMode.Modified)
        End SyncLock
    End Sub

    Public Shared ReadOnly Property SmtpServer() As String
        Get
            Return GetSetting("SmtpServer")
        End Get
    End Property

    Public Shared ReadOnly Property SmtpPort() As Integer
        Get
            Dim port As String = GetSetting("SmtpPort")
            ' A missing or non-numeric setting falls back to 25, the standard SMTP port.
            If IsNumeric(port) Then Return CInt(port)
            Return 25
        End Get
    End Property

    Public Shared ReadOnly Property SmtpUsername() As String
        Get
            Return GetSetting("SmtpUsername")
        End Get
    End Property

    Public Shared ReadOnly Property SmtpPassword() As String
        Get
            Return GetSetting("SmtpPassword")
        End Get
    End Property

    Public Shared ReadOnly Property SmtpFrom() As String
        Get
            Return GetSetting("SmtpFrom")
        End Get
    End Property

End Class
