''' <summary>
''' The program's user interface settings, from the application's configuration file.
''' </summary>
Public Class teldeviaCustomization
    Private Shared ReadOnly mInstance As New teldeviaCustomization

    Public Shared Function Instance() As teldeviaCustomization
        Return mInstance
    End Function

    ''' <summary>
    ''' The culture name of the user interface: the UILocaleID setting, else the current UI
    ''' culture's.
    ''' </summary>
    Public ReadOnly Property UILocaleID As String
        Get
            Return If(ConfigurationManager.AppSettings("UILocaleID"), CultureInfo.CurrentUICulture.Name)
        End Get
    End Property
End Class

''' <summary>
''' The program's settings for outside components, from the application's configuration file.
''' </summary>
Public Class tsiCustomization
    Private Shared ReadOnly mInstance As New tsiCustomization

    Public Shared Function Instance() As tsiCustomization
        Return mInstance
    End Function

    ''' <summary>
    ''' The ZipLicenseKey setting, empty when it is unset.
    ''' </summary>
    Public ReadOnly Property ZipLicenseKey As String
        Get
            Return If(ConfigurationManager.AppSettings("ZipLicenseKey"), "")
        End Get
    End Property
End Class
