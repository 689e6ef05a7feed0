' Stands in for the DevExpress WinForms controls that CompanyFilesView uses (XtraForm,
' SimpleButton and the XtraGrid grid); they are not served by any registry here. Built on
' Windows Forms, with only the members the dialog calls.
Imports System.ComponentModel
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid

Namespace DevExpress.XtraEditors

    Public Class XtraForm
        Inherits Form
    End Class

    Public Class SimpleButton
        Inherits Button
    End Class

End Namespace

Namespace DevExpress.XtraGrid

    ''' <summary>
    ''' Shows the DataSource array in a DataGridView laid out by the MainView's columns.
    ''' </summary>
    Public Class GridControl
        Inherits Control
        Implements ISupportInitialize

        Private ReadOnly _grid As New DataGridView
        Private _dataSource As Object

        Public Property MainView As BaseView
        Public ReadOnly Property ViewCollection As New List(Of BaseView)

        Public Sub New()
            _grid.Dock = DockStyle.Fill
            _grid.AllowUserToAddRows = False
            _grid.AllowUserToDeleteRows = False
            _grid.RowHeadersVisible = False
            _grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            _grid.MultiSelect = False
            AddHandler _grid.CellDoubleClick, AddressOf Grid_CellDoubleClick
            Controls.Add(_grid)
        End Sub

        Public Property DataSource As Object
            Get
                Return _dataSource
            End Get
            Set(value As Object)
                _dataSource = value
                Fill()
            End Set
        End Property

        ''' <summary>The grid row that has the focus, -1 when none.</summary>
        Friend ReadOnly Property FocusedRowIndex As Integer
            Get
                If _grid.CurrentRow Is Nothing Then Return -1
                Return _grid.CurrentRow.Index
            End Get
        End Property

        ' One column per visible GridColumn in VisibleIndex order, one row per element.
        ' Columns can't be sorted, so a row's index is its index in the data source.
        Private Sub Fill()
            _grid.Rows.Clear()
            _grid.Columns.Clear()
            Dim view = TryCast(MainView, GridView)
            If view Is Nothing OrElse _dataSource Is Nothing Then Return
            Dim cols = view.Columns.Where(Function(c) c.Visible).OrderBy(Function(c) c.VisibleIndex).ToList()
            For Each c In cols
                _grid.Columns.Add(New DataGridViewTextBoxColumn With {
                    .Name = c.Name, .HeaderText = c.Caption, .Width = c.Width,
                    .SortMode = DataGridViewColumnSortMode.NotSortable})
            Next
            _grid.ReadOnly = Not view.OptionsBehavior.Editable
            For Each item In CType(_dataSource, IEnumerable)
                _grid.Rows.Add(cols.Select(Function(c) CallByName(item, c.FieldName, CallType.Get)).ToArray())
            Next
        End Sub

        Private Sub Grid_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
            Dim view = TryCast(MainView, GridView)
            If e.RowIndex >= 0 AndAlso view IsNot Nothing Then view.OnDoubleClick()
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraGrid.Views.Base

    Public Class BaseView
        Inherits Component
    End Class

End Namespace

Namespace DevExpress.XtraGrid.Views.Grid

    Public Class GridView
        Inherits BaseView
        Implements ISupportInitialize

        Public ReadOnly Property Columns As New List(Of GridColumn)
        Public Property GridControl As GridControl
        Public Property Name As String
        Public ReadOnly Property OptionsBehavior As New GridOptionsBehavior
        Public ReadOnly Property OptionsCustomization As New GridOptionsCustomization
        Public ReadOnly Property OptionsView As New GridOptionsView

        ''' <summary>Raised when a data row is double-clicked.</summary>
        Public Event DoubleClick As EventHandler

        Friend Sub OnDoubleClick()
            RaiseEvent DoubleClick(Me, EventArgs.Empty)
        End Sub

        ''' <summary>Index in the data source of the focused row; negative when no row has the focus.</summary>
        Public Function GetFocusedDataSourceRowIndex() As Integer
            If GridControl Is Nothing Then Return -1
            Return GridControl.FocusedRowIndex
        End Function

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class GridOptionsBehavior
        Public Property Editable As Boolean = True
    End Class

    Public Class GridOptionsCustomization
        Public Property AllowGroup As Boolean = True
    End Class

    Public Class GridOptionsView
        Public Property ShowGroupPanel As Boolean = True
    End Class

End Namespace

Namespace DevExpress.XtraGrid.Columns

    Public Class GridColumn
        Public Property Caption As String
        Public Property FieldName As String
        Public Property Name As String
        Public Property Visible As Boolean
        Public Property VisibleIndex As Integer
        Public Property Width As Integer = 75
    End Class

End Namespace
