Namespace pmResources.Properties
    ''' <summary>
    ''' The program's user interface strings.
    ''' </summary>
    Public Class Resources
        Public Const ERROR_IO_ERROR As String = "File Error"
        Public Const ERROR_SHARING_VIOLATION As String = "File In Use"
        ''' <summary>
        ''' {0} takes the file's path, filled in with String.Format.
        ''' </summary>
        Public Const ERROR_TRADE_EXPORT_FILE_ERROR As String = "The position list could not be written to {0}."
        Public Const ERROR_TRADE_EXPORT_FILE_LOCKED As String = "The position list {0} is in use by another program and could not be replaced."
        Public Const GENERIC_UNITS_MINUTES As String = "Minutes"
        Public Const GENERIC_UNITS_SECONDS As String = "Seconds"
        Public Const STR_EXPORT_ERROR_TITLE As String = "Export Error"
        Public Const STR_EXPORT_TITLE As String = "Export"
        ''' <summary>
        ''' A file dialog filter: description and pattern alternate between bars, and semicolons
        ''' join the patterns of one entry, so two choices are offered, HTML files and all files.
        ''' </summary>
        Public Const STR_FILE_EXTENSION_HTML As String = "HTML Files (*.htm;*.html)|*.htm;*.html|All Files (*.*)|*.*"
    End Class
End Namespace
