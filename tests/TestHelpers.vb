Imports GemBox.Spreadsheet

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A new empty folder for one test's files.
''' </summary>
Friend Module TestFolder
    Public Function Create() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "pmImportExportTests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function
End Module

''' <summary>
''' Lets a test begin behind the spreadsheet and zip licence checks, until it is disposed.
''' </summary>
Friend Class BehindLicences
    Implements IDisposable

    Public Sub New()
        SpreadsheetInfo.LicenseConfirmedByTest = True
        Chilkat.Zip.UnlockedByTest = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SpreadsheetInfo.LicenseConfirmedByTest = False
        Chilkat.Zip.UnlockedByTest = False
    End Sub
End Class

''' <summary>
''' Answers the forms the code under test opens, as a user would: a timer finds each newly shown
''' form and hands it to the answer once, and its title is kept.
''' </summary>
Friend Class FormAnswer
    Implements IDisposable

    Private WithEvents mTimer As New Timer With {.Interval = 200}
    Private ReadOnly mAnswer As Action(Of Form)
    Private ReadOnly mAnswered As New List(Of Form)
    Public ReadOnly Titles As New List(Of String)

    Public Sub New(ByVal answer As Action(Of Form))
        mAnswered.AddRange(Application.OpenForms.Cast(Of Form)())
        mAnswer = answer
        mTimer.Start()
    End Sub

    ''' <summary>
    ''' Closes message boxes, which answers them with Cancel.
    ''' </summary>
    Public Shared Sub CloseMessageBox(ByVal f As Form)
        If f.GetType().Name = "MessageBoxForm" Then f.Close()
    End Sub

    Private Sub mTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles mTimer.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToArray()
            If f.Visible AndAlso Not mAnswered.Contains(f) Then
                mAnswered.Add(f)
                Titles.Add(f.Text)
                mAnswer(f)
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mTimer.Dispose()
    End Sub
End Class

''' <summary>
''' The program's stored instruments and price series.
''' </summary>
Friend Module ProgramData
    ''' <summary>
    ''' Removes what earlier tests stored.
    ''' </summary>
    Public Sub Clear()
        If Directory.Exists(pmDataSetProviders.dspBase.DataFolder) Then Directory.Delete(pmDataSetProviders.dspBase.DataFolder, True)
    End Sub

    Public Function Table(ByVal name As String) As DataTable
        Dim ds As New DataSet
        ds.ReadXml(Path.Combine(pmDataSetProviders.dspBase.DataFolder, name & ".xml"))
        Return ds.Tables(name)
    End Function

    Public Function Bars(ByVal priceID As Integer) As String()
        Return File.ReadAllLines(Path.Combine(pmDataSetProviders.dspBase.DataFolder, "Price" & priceID & ".csv"))
    End Function
End Module
