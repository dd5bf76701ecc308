' Stand-in for the Janus Windows Forms controls, which can't be had here. The edit controls are
' plain Windows Forms controls; the GridEX family is a plain holder of tables, columns, column
' sets, groups, rows, cells, format styles and conditions that a caller fills and the exporter
' reads. Only the members the program calls are here.

Namespace Janus.Windows.UI
    Public Enum BackgroundGradientMode
        None
        ForwardDiagonal
    End Enum
End Namespace

Namespace Janus.Windows.UI.Dock
    Public Enum PanelVisualStyle
        Standard
        Office2003
    End Enum
End Namespace

Namespace Janus.Windows.EditControls
    Public Enum FrameStyle
        Standard
        None
    End Enum

    Public Enum BackgroundStyle
        [Default]
        ControlLightLight
    End Enum

    Public Enum ComboStyle
        Combo
        DropDownList
    End Enum

    Public Class UIGroupBox
        Inherits GroupBox
        Implements System.ComponentModel.ISupportInitialize

        Public Property FrameStyle As FrameStyle
        Public Property UseThemes As Boolean = True
        Public Property BackgroundStyle As BackgroundStyle
        Public Property VisualStyle As Janus.Windows.UI.Dock.PanelVisualStyle

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class UIFormatStyle
        Public Property BackColor As Color
        Public Property BackColorGradient As Color
        Public Property BackgroundGradientMode As Janus.Windows.UI.BackgroundGradientMode
        Public Property ForeColor As Color
    End Class

    Public Class UIStateStyles
        Public ReadOnly Property FormatStyle As New UIFormatStyle
    End Class

    Public Class UIButton
        Inherits Button

        Public ReadOnly Property StateStyles As New UIStateStyles
        Public Property UseThemes As Boolean = True
    End Class

    ''' <summary>
    ''' An item of a UIComboBox: the text shown and the value behind it.
    ''' </summary>
    Public Class UIComboBoxItem
        Public ReadOnly Text As String
        Public ReadOnly Value As Object

        Public Sub New(ByVal text As String, ByVal value As Object)
            Me.Text = text
            Me.Value = value
        End Sub

        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    Public Class UIComboBoxItemCollection
        Private mCombo As ComboBox

        Friend Sub New(ByVal combo As ComboBox)
            mCombo = combo
        End Sub

        Public Sub Add(ByVal text As String, ByVal value As Object)
            mCombo.Items.Add(New UIComboBoxItem(text, value))
        End Sub

        Public Sub Clear()
            mCombo.Items.Clear()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return mCombo.Items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As UIComboBoxItem
            Get
                Return mCombo.Items(index)
            End Get
        End Property
    End Class

    Public Class UIComboBox
        Inherits ComboBox

        Private mItems As UIComboBoxItemCollection

        Public Sub New()
            mItems = New UIComboBoxItemCollection(Me)
        End Sub

        Public Shadows ReadOnly Property Items As UIComboBoxItemCollection
            Get
                Return mItems
            End Get
        End Property

        Public Property ComboStyle As ComboStyle
            Get
                Return If(DropDownStyle = ComboBoxStyle.DropDownList, ComboStyle.DropDownList, ComboStyle.Combo)
            End Get
            Set(ByVal value As ComboStyle)
                DropDownStyle = If(value = ComboStyle.DropDownList, ComboBoxStyle.DropDownList, ComboBoxStyle.DropDown)
            End Set
        End Property

        ''' <summary>
        ''' The value of the selected item; setting it selects the first item with an equal value.
        ''' </summary>
        Public Shadows Property SelectedValue As Object
            Get
                Dim selected As UIComboBoxItem = TryCast(SelectedItem, UIComboBoxItem)
                Return If(selected Is Nothing, Nothing, selected.Value)
            End Get
            Set(ByVal value As Object)
                For i As Integer = 0 To mItems.Count - 1
                    If Object.Equals(mItems(i).Value, value) Then
                        SelectedIndex = i
                        Return
                    End If
                Next
                SelectedIndex = -1
            End Set
        End Property
    End Class
End Namespace

Namespace Janus.Windows.GridEX
    Public Enum TextAlignment
        Empty
        Near
        Center
        Far
    End Enum

    Public Enum TriState
        Empty
        [True]
        [False]
    End Enum

    Public Enum InheritableBoolean
        [Default]
        [True]
        [False]
    End Enum

    Public Enum CellLayoutMode
        UseColumns
        UseColumnSets
    End Enum

    Public Enum RowType
        Record
        GroupHeader
        GroupFooter
        TotalRow
    End Enum

    Public Enum GridLines
        [Default]
        None
        Horizontal
        Vertical
        Both
    End Enum

    ''' <summary>
    ''' The operators of a format condition.
    ''' </summary>
    Public Enum ConditionOperator
        Equal = 0
        NotEqual = 1
        GreaterThan = 2
        LessThan = 3
        GreaterThanOrEqualTo = 4
        LessThanOrEqualTo = 5
        Between = 6
        NotBetween = 7
        Contains = 8
        NotContains = 9
        BeginsWith = 10
        EndsWith = 11
        WasNull = 12
        IsNull = 13
        IsBlank = 14
        IsNotBlank = 15
    End Enum

    ''' <summary>
    ''' Every property starts unset: empty colors, TriState.Empty, size 0, no font.
    ''' </summary>
    Public Class GridEXFormatStyle
        Public Property BackColor As Color
        Public Property ForeColor As Color
        Public Property FontBold As TriState
        Public Property FontItalic As TriState
        Public Property FontStrikeout As TriState
        Public Property FontUnderline As TriState
        Public Property FontSize As Single
        Public Property FontName As String = ""
        Public Property Font As Font
    End Class

    Public Class GridEXFormatCondition
        Public Property Column As GridEXColumn
        Public Property TargetColumn As GridEXColumn
        Public Property ConditionOperator As ConditionOperator
        Public Property Value1 As Object
        Public Property Value2 As Object
        Public Property FormatStyle As New GridEXFormatStyle
    End Class

    Public Class GridEX
        Inherits Control

        Private mRootTable As GridEXTable
        ''' <summary>
        ''' The rows in display order, as the caller lays them out.
        ''' </summary>
        Public ReadOnly Rows As New List(Of GridEXRow)

        Public Sub New()
            mRootTable = New GridEXTable(Me)
        End Sub

        Public ReadOnly Property RootTable As GridEXTable
            Get
                Return mRootTable
            End Get
        End Property

        Public Property ColumnHeaders As InheritableBoolean = InheritableBoolean.True
        Public Property GridLines As GridLines
        Public Property GridLineColor As Color
        Public Property HeaderFormatStyle As New GridEXFormatStyle
        Public Property RowFormatStyle As New GridEXFormatStyle
        Public Property PreviewRowFormatStyle As New GridEXFormatStyle
        Public Property GroupRowFormatStyle As New GridEXFormatStyle
        Public Property GroupTotalRowFormatStyle As New GridEXFormatStyle
        Public Property TotalRowFormatStyle As New GridEXFormatStyle

        Public ReadOnly Property RowCount As Integer
            Get
                Return Rows.Count
            End Get
        End Property

        ''' <summary>
        ''' GetRow reads straight from the Rows list the caller filled, with no data source behind
        ''' it. GridEX instead builds its rows from the data it is bound to.
        ''' </summary>
        Public Function GetRow(ByVal index As Integer) As GridEXRow
            Return Rows(index)
        End Function
    End Class

    Public Class GridEXTable
        Private mGrid As GridEX

        Public Sub New(ByVal grid As GridEX)
            mGrid = grid
            Columns = New GridEXColumnCollection(Me)
            ColumnSets = New GridEXColumnSetCollection(Me)
            Groups = New GridEXGroupCollection(Me)
        End Sub

        Public ReadOnly Property GridEX As GridEX
            Get
                Return mGrid
            End Get
        End Property

        Public Property Key As String = ""
        Public Property CellLayoutMode As CellLayoutMode
        Public Property ColumnSetRowCount As Integer = 1
        ''' <summary>
        ''' -1 means automatic.
        ''' </summary>
        Public Property RowHeight As Integer = -1
        Public Property HeaderLines As Integer = 1
        Public ReadOnly Property Columns As GridEXColumnCollection
        Public ReadOnly Property ColumnSets As GridEXColumnSetCollection
        Public ReadOnly Property Groups As GridEXGroupCollection
        Public ReadOnly Property FormatConditions As New List(Of GridEXFormatCondition)
        Public Property HeaderFormatStyle As GridEXFormatStyle
        Public Property RowFormatStyle As GridEXFormatStyle
        Public Property PreviewRowFormatStyle As GridEXFormatStyle
        Public Property GroupRowFormatStyle As GridEXFormatStyle
        Public Property GroupTotalRowFormatStyle As GridEXFormatStyle
        Public Property TotalRowFormatStyle As GridEXFormatStyle
    End Class

    Public Class GridEXColumn
        Public Sub New(ByVal key As String, ByVal caption As String)
            Me.Key = key
            Me.Caption = caption
        End Sub

        Public Property Key As String
        Public Property Caption As String
        Public Property Table As GridEXTable
        Public Property Index As Integer = -1
        ''' <summary>
        ''' -1 while the column is not placed.
        ''' </summary>
        Public Property Position As Integer = -1
        Public Property Visible As Boolean = True
        ''' <summary>
        ''' Spans are -1 while unset.
        ''' </summary>
        Public Property ColSpan As Integer = -1
        Public Property RowSpan As Integer = -1
        Public Property ColumnSetRow As Integer
        Public Property Width As Integer = 100
        Public Property WordWrap As Boolean
        Public Property TextAlignment As TextAlignment
        Public Property HeaderAlignment As TextAlignment
        Public Property HeaderStyle As GridEXFormatStyle
        Public Property CellStyle As GridEXFormatStyle
        Public Property GroupRowStyle As GridEXFormatStyle

        Public ReadOnly Property GridEX As GridEX
            Get
                Return Table.GridEX
            End Get
        End Property
    End Class

    Public Class GridEXColumnCollection
        Inherits System.Collections.ObjectModel.Collection(Of GridEXColumn)

        Private mTable As GridEXTable

        Friend Sub New(ByVal table As GridEXTable)
            mTable = table
        End Sub

        ''' <summary>
        ''' Adds the column to the table and places it after the columns placed so far.
        ''' </summary>
        Public Overloads Function Add(ByVal key As String, ByVal caption As String) As GridEXColumn
            Dim col As New GridEXColumn(key, caption)
            col.Table = mTable
            col.Index = Count
            col.Position = Me.Where(Function(c) c.Position >= 0).Count()
            MyBase.Add(col)
            Return col
        End Function

        Default Public Overloads ReadOnly Property Item(ByVal key As String) As GridEXColumn
            Get
                Return Me.FirstOrDefault(Function(c) c.Key = key)
            End Get
        End Property

        Public Function GetColumnInPosition(ByVal position As Integer) As GridEXColumn
            Return Me.FirstOrDefault(Function(c) c.Position = position)
        End Function
    End Class

    Public Class GridEXColumnSet
        Private mSlots As New Dictionary(Of Point, GridEXColumn)

        Public Property Table As GridEXTable
        Public Property Caption As String = ""
        Public Property Visible As Boolean = True
        Public Property Position As Integer = -1
        Public Property ColumnCount As Integer = 1
        Public Property HeaderAlignment As TextAlignment
        Public Property HeaderStyle As GridEXFormatStyle

        ''' <summary>
        ''' Puts the column at (row, col) of the set; it covers as many slots as its spans say.
        ''' </summary>
        Public Sub Add(ByVal column As GridEXColumn, ByVal row As Integer, ByVal col As Integer)
            column.ColumnSetRow = row
            For r As Integer = row To row + Math.Max(column.RowSpan, 1) - 1
                For c As Integer = col To col + Math.Max(column.ColSpan, 1) - 1
                    mSlots(New Point(c, r)) = column
                Next
            Next
        End Sub

        ''' <summary>
        ''' The column covering the slot, or Nothing for an empty slot.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal row As Integer, ByVal col As Integer) As GridEXColumn
            Get
                Dim column As GridEXColumn = Nothing
                mSlots.TryGetValue(New Point(col, row), column)
                Return column
            End Get
        End Property
    End Class

    Public Class GridEXColumnSetCollection
        Inherits System.Collections.ObjectModel.Collection(Of GridEXColumnSet)

        Private mTable As GridEXTable

        Friend Sub New(ByVal table As GridEXTable)
            mTable = table
        End Sub

        Public Overloads Function Add(ByVal caption As String, ByVal columnCount As Integer) As GridEXColumnSet
            Dim cs As New GridEXColumnSet
            cs.Table = mTable
            cs.Caption = caption
            cs.ColumnCount = columnCount
            cs.Position = Count
            MyBase.Add(cs)
            Return cs
        End Function

        Public Function GetColumnSetInPosition(ByVal position As Integer) As GridEXColumnSet
            Return Me.FirstOrDefault(Function(cs) cs.Position = position)
        End Function
    End Class

    Public Class GridEXGroup
        Public Property Table As GridEXTable
        Public Property Column As GridEXColumn
        Public Property Index As Integer
        Public Property HeaderCaption As String
    End Class

    Public Class GridEXGroupCollection
        Inherits System.Collections.ObjectModel.Collection(Of GridEXGroup)

        Private mTable As GridEXTable

        Friend Sub New(ByVal table As GridEXTable)
            mTable = table
        End Sub

        ''' <summary>
        ''' Groups by the column, one level below the groups added before.
        ''' </summary>
        Public Overloads Function Add(ByVal column As GridEXColumn) As GridEXGroup
            Dim grp As New GridEXGroup
            grp.Table = mTable
            grp.Column = column
            grp.Index = Count
            grp.HeaderCaption = column.Caption
            MyBase.Add(grp)
            Return grp
        End Function
    End Class

    Public Class GridEXRow
        Private mTable As GridEXTable
        Private mCells As New Dictionary(Of GridEXColumn, GridEXCell)

        Public Sub New(ByVal table As GridEXTable, ByVal kind As RowType)
            mTable = table
            Me.RowType = kind
        End Sub

        Public ReadOnly Property Table As GridEXTable
            Get
                Return mTable
            End Get
        End Property

        Public ReadOnly Property GridEX As GridEX
            Get
                Return mTable.GridEX
            End Get
        End Property

        Public ReadOnly Property RowType As RowType
        ''' <summary>
        ''' The group of a group header or footer row.
        ''' </summary>
        Public Property Group As GridEXGroup
        Public Property GroupCaption As String = ""
        Public Property Selected As Boolean
        Public Property PreviewRowVisible As Boolean
        Public Property PreviewRowText As String

        ''' <summary>
        ''' The row's cell in the column; Nothing for no column.
        ''' </summary>
        Public ReadOnly Property Cells(ByVal column As GridEXColumn) As GridEXCell
            Get
                If column Is Nothing Then Return Nothing
                If Not mCells.ContainsKey(column) Then mCells(column) = New GridEXCell(Me, column)
                Return mCells(column)
            End Get
        End Property

        Public ReadOnly Property Cells(ByVal key As String) As GridEXCell
            Get
                Return Cells(mTable.Columns(key))
            End Get
        End Property

        Public ReadOnly Property Cells(ByVal index As Integer) As GridEXCell
            Get
                Return Cells(mTable.Columns.FirstOrDefault(Function(c) c.Index = index))
            End Get
        End Property
    End Class

    Public Class GridEXCell
        Private mRow As GridEXRow
        Private mColumn As GridEXColumn

        Public Sub New(ByVal row As GridEXRow, ByVal column As GridEXColumn)
            mRow = row
            mColumn = column
        End Sub

        Public ReadOnly Property Row As GridEXRow
            Get
                Return mRow
            End Get
        End Property

        Public ReadOnly Property Column As GridEXColumn
            Get
                Return mColumn
            End Get
        End Property

        Public Property Value As Object
        Public Property FormatStyle As GridEXFormatStyle

        ''' <summary>
        ''' The value as it is shown: empty for no value.
        ''' </summary>
        Public ReadOnly Property Text As String
            Get
                ' Text here is only CStr of Value, so no column format string is applied. GridEX
                ' instead gives the formatted text it displays.
                If Value Is Nothing OrElse IsDBNull(Value) Then Return ""
                Return CStr(Value)
            End Get
        End Property
    End Class
End Namespace

Namespace Janus.Windows.GridEX.EditControls
    Public Class EditBox
        Inherits TextBox

        Public Property TextAlignment As Janus.Windows.GridEX.TextAlignment
    End Class
End Namespace
