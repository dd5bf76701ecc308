' Exports a set of grids to an Excel file as soon as the form loads and reports the outcome
' through DialogResult. The constructor stores the grids, file name and format culture; Load shows
' the form and calls Export, which passes currencies and culture to the shared exporter. The
' Cancel button only sets the exporter's CancelExport flag, which Export reads afterwards to
' choose Cancel or OK.
Imports System.Windows.Forms
Imports GemBox.Spreadsheet
Imports pmResources.Properties
Imports pmMessageBoxes
Imports pmDataSetProviders

Public Class frmExport

    Private Grids As GridExporter.ExportableGrid()
    Dim exporter As New GridExporter
    ''' <summary>
    ''' Culture used to format exported values, kept apart from the thread culture the constructor
    ''' switches to the UI locale.
    ''' </summary>
    Private expCulture As Globalization.CultureInfo

    Private outputName As String = Nothing

    Public Sub New(ByVal grids() As GridExporter.ExportableGrid, ByVal filename As String, ByRef fmtCulture As Globalization.CultureInfo, Optional ByVal description As String = "")

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        If description <> "" Then
            Me.lblMessage.Text = description
        End If

        'set Excel license
        SpreadsheetInfo.SetLicense("YOUR-LICENSE-KEY")

        Me.Grids = grids

        outputName = filename

        'we've to print out format in this culture
        expCulture = fmtCulture

        'set current thread culture to the ui culture 
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.GetCultureInfo(teldeviaCustomization.Instance.UILocaleID)
        System.Threading.Thread.CurrentThread.CurrentUICulture = System.Globalization.CultureInfo.GetCultureInfo(teldeviaCustomization.Instance.UILocaleID)

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        exporter.CancelExport = True
    End Sub

    Private Sub frmExport_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Load runs before the form first appears, so it is shown explicitly before the export
        ' starts.
        Me.Show()
        Export()

    End Sub

    Private Sub Export()

        Dim currencies As IDictionary(Of String, String) = dspCurrency.CurrencyCodeToSymbolMap

        Try
            exporter.Currencies = currencies
            exporter.ExportCulture = expCulture
            exporter.QuickExportToExcel(Grids, outputName)

            ' A cancelled export reports Cancel, not OK.
            If exporter.CancelExport Then
                DialogResult = Windows.Forms.DialogResult.Cancel
            Else
                DialogResult = Windows.Forms.DialogResult.OK
            End If

        Catch ex As Exception
            DialogMgr.Instance.ErrorBox(Resources.STR_EXPORT_ERROR_TITLE, ex.Message)

            DialogResult = Windows.Forms.DialogResult.Cancel
        End Try

    End Sub

End Class
