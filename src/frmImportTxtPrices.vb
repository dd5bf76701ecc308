Public Class frmImportTxtPrices
    Inherits Form

    Friend Sub New(guesses As PriceTextFileImporter.ParseInfo)
        MyBase.New
        Me.InitializeComponent()
        Me.Initialize(guesses)
    End Sub

    Private Sub Initialize(guesses As PriceTextFileImporter.ParseInfo)

        Dim fieldTypes = [Enum].GetValues(GetType(PriceTextFileImporter.FieldType))
        ' A FieldType() array implements IEnumerable(Of FieldType), so the cast holds; the list
        ' copy lets guessed fields be struck off below.
        Dim remainingFieldTypes As New List(Of PriceTextFileImporter.FieldType)(DirectCast(fieldTypes, IEnumerable(Of PriceTextFileImporter.FieldType)))
        Dim delimiters = [Enum].GetValues(GetType(PriceTextFileImporter.DelimType))

        lstFields.Items.Clear()
        lstAvailableFields.Items.Clear()
        ' With no guesses, or guesses without fields, the order list starts empty and every field
        ' stays available. Guessed fields keep their guessed order.
        For Each fty As PriceTextFileImporter.FieldType In If(If(guesses Is Nothing, Nothing, guesses.fields), New PriceTextFileImporter.FieldType() {})
            Dim label As String = PriceTextFileImporter.FieldTypeToString(fty)
            lstFields.Items.Add(label)
            ' Remove drops only one match, so a field guessed twice is listed twice in the order.
            remainingFieldTypes.Remove(fty)
        Next
        For Each fty As PriceTextFileImporter.FieldType In remainingFieldTypes
            Dim label As String = PriceTextFileImporter.FieldTypeToString(fty)
            lstAvailableFields.Items.Add(label)
        Next

        For Each st As PriceTextFileImporter.DelimType In delimiters
            Dim name As String = [Enum].GetName(GetType(PriceTextFileImporter.DelimType), st)
            cmbDelimiter.Items.Add(name, st)
        Next st

        If guesses Is Nothing Then
            cmbDelimiter.SelectedIndex = 0
        Else
            cmbDelimiter.SelectedValue = guesses.delim
        End If

        cmbDateFormat.Items.Clear()
        ' ParseInfo tells these two entries apart by their "DETECT" and "CUSTOM" prefixes, so a
        ' listed format starting with either word would be read as that choice.
        cmbDateFormat.Items.Add("Detect Automatically", "Detect Automatically")
        cmbDateFormat.Items.Add("Custom", "Custom")
        For Each dateFormat As String In PriceTextFileImporter.DateFormats
            cmbDateFormat.Items.Add(dateFormat, dateFormat)
        Next
        ' Index 0 is "Detect Automatically", which keeps the custom pattern box hidden.
        cmbDateFormat.SelectedIndex = 0

        chkIgnoreFirstLine.Checked = guesses IsNot Nothing AndAlso guesses.skipFirstLine

    End Sub

    Friend ReadOnly Property ParseInfo() As PriceTextFileImporter.ParseInfo
        Get
            Dim info As New PriceTextFileImporter.ParseInfo

            info.delim = CType(cmbDelimiter.SelectedValue, PriceTextFileImporter.DelimType)
            Dim dateFormat As String = CStr(cmbDateFormat.SelectedValue)
            If dateFormat.Trim.ToUpper.StartsWith("DETECT") Then
                ' Nothing tells the importer to detect the date format.
                info.dateFormat = Nothing
            ElseIf dateFormat.Trim.ToUpper.StartsWith("CUSTOM") Then
                info.dateFormat = txtCustomDate.Text
            Else
                info.dateFormat = dateFormat
            End If

            ' The list order is the column order of the file. With no fields, both arrays are
            ' empty.
            Dim labels(lstFields.Items.Count - 1) As String
            For i As Integer = 0 To lstFields.Items.Count - 1
                labels(i) = CStr(lstFields.Items(i))
            Next i
            Dim fields(labels.Length - 1) As PriceTextFileImporter.FieldType
            For i As Integer = 0 To labels.Length - 1
                ' Labels are turned back into field types, so StringToFieldType has to accept
                ' every label FieldTypeToString gives.
                fields(i) = PriceTextFileImporter.StringToFieldType(labels(i))
            Next i
            info.fields = fields

            info.skipFirstLine = chkIgnoreFirstLine.Checked
            Return info
        End Get
    End Property

    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        Dim selectedItem As Object = lstAvailableFields.SelectedItem
        Dim index As Integer = lstAvailableFields.SelectedIndex
        If index >= 0 Then
            ' The item is read before RemoveAt, which changes the selection, and is added at the
            ' end.
            lstAvailableFields.Items.RemoveAt(index)
            lstFields.Items.Add(selectedItem)
        End If
    End Sub

    Private Sub btnRemove_Click(sender As Object, e As EventArgs) Handles btnRemove.Click
        Dim selectedItem As Object = lstFields.SelectedItem
        Dim index As Integer = lstFields.SelectedIndex
        If index >= 0 Then
            lstFields.Items.RemoveAt(index)
            lstAvailableFields.Items.Add(selectedItem)
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub btnUp_Click(sender As Object, e As EventArgs) Handles btnUp.Click
        Dim index As Integer = lstFields.SelectedIndex
        ' The check skips both the first item and no selection (-1).
        If index > 0 Then
            Dim selectedItem As Object = lstFields.SelectedItem
            lstFields.Items.RemoveAt(index)
            lstFields.Items.Insert(index - 1, selectedItem)
        End If
    End Sub

    Private Sub btnDown_Click(sender As Object, e As EventArgs) Handles btnDown.Click
        Dim index As Integer = lstFields.SelectedIndex
        If index >= 0 AndAlso index < lstFields.Items.Count - 1 Then
            Dim selectedItem As Object = lstFields.SelectedItem
            lstFields.Items.RemoveAt(index)
            lstFields.Items.Insert(index + 1, selectedItem)
        End If
    End Sub

    Private Sub cmbDateFormat_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbDateFormat.SelectedIndexChanged
        If cmbDateFormat.SelectedValue.ToString().ToUpper().Trim() = "CUSTOM" Then
            txtCustomDate.Visible = True
        Else
            txtCustomDate.Visible = False
        End If

    End Sub

End Class
