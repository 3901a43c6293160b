' Stand-in for the commercial Janus.Windows controls used by Spesometro2014, built over WinForms:
' GridEX is a DataGridView, UIGroupBox a GroupBox and UIButton a Button. Only the members that the
' program calls or its designer sets are here; the look-and-feel properties are kept and not drawn.
' A GridEX takes its columns from DesignTimeLayout.LayoutString, a format of this stand-in's own:
' the column captions separated by "|". Column 0 is always the row's check box.
Namespace Janus.Windows.UI
    Public Enum VisualStyle
        Standard
        Office2007
    End Enum
End Namespace

Namespace Janus.Windows.UI.Dock
    Public Enum PanelVisualStyle
        Standard
        OfficeXP
    End Enum
End Namespace

Namespace Janus.Windows.EditControls
    Public Enum TextAlignment
        Near
        Center
        Far
    End Enum

    Public Class UIGroupBox
        Inherits GroupBox
        Implements System.ComponentModel.ISupportInitialize

        Public Property VisualStyle As Janus.Windows.UI.Dock.PanelVisualStyle

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class UIButton
        Inherits Button

        Private ReadOnly Suggerimento As New ToolTip()

        Public Property VisualStyle As Janus.Windows.UI.VisualStyle

        Private mAllineamento As TextAlignment

        ''' <summary>Where the text stands, the image staying on the left.</summary>
        Public Property TextHorizontalAlignment As TextAlignment
            Get
                Return mAllineamento
            End Get
            Set(ByVal value As TextAlignment)
                mAllineamento = value
                TextAlign = {ContentAlignment.MiddleLeft, ContentAlignment.MiddleCenter, ContentAlignment.MiddleRight}(value)
                ImageAlign = ContentAlignment.MiddleLeft
            End Set
        End Property

        Public Property ToolTipText As String
            Get
                Return Suggerimento.GetToolTip(Me)
            End Get
            Set(ByVal value As String)
                Suggerimento.SetToolTip(Me, value)
            End Set
        End Property
    End Class
End Namespace

Namespace Janus.Windows.GridEX
    Public Enum InheritableBoolean
        [Default]
        [True]
        [False]
    End Enum

    Public Enum BoundMode
        Bound
        Unbound
    End Enum

    Public Enum EnterKeyBehavior
        None
        NextCell
    End Enum

    Public Enum FilterRowButtonStyle
        None
        SmartTag
    End Enum

    Public Enum FilterRowUpdateMode
        WhileTyping
        WhenLeaving
    End Enum

    Public Enum VisualStyle
        Standard
        Office2007
    End Enum

    Public Enum RowCheckState
        Unchecked
        Checked
    End Enum

    Public Class GridEXLayout
        Public Property LayoutString As String = ""
    End Class

    Public Class GridEX
        Inherits DataGridView

        Private mLayout As GridEXLayout
        Private mAllowEdit As InheritableBoolean = InheritableBoolean.Default

        Public Sub New()
            AllowUserToAddRows = False
            AllowUserToDeleteRows = False
            RowHeadersVisible = False
            SelectionMode = DataGridViewSelectionMode.FullRowSelect
        End Sub

        Public Property AllowColumnDrag As Boolean
        Public Property AlternatingColors As Boolean
        Public Property BoundMode As BoundMode
        Public Property DynamicFiltering As Boolean
        Public Property EnterKeyBehavior As EnterKeyBehavior
        Public Property FilterRowButtonStyle As FilterRowButtonStyle
        Public Property FilterRowUpdateMode As FilterRowUpdateMode
        Public Property GroupByBoxVisible As Boolean
        Public Property SettingsKey As String
        Public Property UseCompatibleTextRendering As Boolean
        Public Property VisualStyle As VisualStyle

        Public Property ColumnAutoResize As Boolean
            Get
                Return AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            End Get
            Set(ByVal value As Boolean)
                AutoSizeColumnsMode = If(value, DataGridViewAutoSizeColumnsMode.Fill, DataGridViewAutoSizeColumnsMode.None)
            End Set
        End Property

        ''' <summary>False makes every column but the check box read-only.</summary>
        Public Property AllowEdit As InheritableBoolean
            Get
                Return mAllowEdit
            End Get
            Set(ByVal value As InheritableBoolean)
                mAllowEdit = value
                For Each Colonna As DataGridViewColumn In Columns
                    Colonna.ReadOnly = Colonna.Index > 0 AndAlso value = InheritableBoolean.False
                Next
            End Set
        End Property

        ''' <summary>Builds the columns from the layout's captions; column 0 is the check box.</summary>
        Public Property DesignTimeLayout As GridEXLayout
            Get
                Return mLayout
            End Get
            Set(ByVal value As GridEXLayout)
                mLayout = value
                Columns.Clear()
                Dim Titoli As String() = value.LayoutString.Split("|"c)
                For i = 0 To Titoli.Length - 1
                    Dim Colonna As DataGridViewColumn = If(i = 0, CType(New DataGridViewCheckBoxColumn(), DataGridViewColumn), New DataGridViewTextBoxColumn())
                    Colonna.HeaderText = Titoli(i)
                    Colonna.Name = "Colonna" & i
                    Columns.Add(Colonna)
                Next
                AllowEdit = mAllowEdit
            End Set
        End Property

        ''' <summary>The current row, by its position; moving it also moves what SelectedItems returns.</summary>
        Public Property Row As Integer

        Public ReadOnly Property SelectedItems As List(Of GridEXSelectedItem)
            Get
                Return New List(Of GridEXSelectedItem) From {New GridEXSelectedItem(New GridEXRow(Rows(Row)))}
            End Get
        End Property

        Public Sub ClearItems()
            Rows.Clear()
            Row = 0
        End Sub

        ''' <summary>Adds an unticked row at the end and returns it.</summary>
        Public Function AddItem() As GridEXRow
            Dim Riga As DataGridViewRow = Rows(Rows.Add())
            Riga.Cells(0).Value = False
            Return New GridEXRow(Riga)
        End Function

        ' A ticked box counts at once, not only when the cell is left.
        Protected Overrides Sub OnCurrentCellDirtyStateChanged(ByVal e As EventArgs)
            MyBase.OnCurrentCellDirtyStateChanged(e)
            If IsCurrentCellDirty AndAlso CurrentCell.ColumnIndex = 0 Then CommitEdit(DataGridViewDataErrorContexts.Commit)
        End Sub
    End Class

    Public Class GridEXSelectedItem
        Private ReadOnly Riga As GridEXRow

        Friend Sub New(ByVal Selezionata As GridEXRow)
            Riga = Selezionata
        End Sub

        Public Function GetRow() As GridEXRow
            Return Riga
        End Function
    End Class

    Public Class GridEXRow
        Private ReadOnly Riga As DataGridViewRow

        Friend Sub New(ByVal Origine As DataGridViewRow)
            Riga = Origine
        End Sub

        Public ReadOnly Property Cells As DataGridViewCellCollection
            Get
                Return Riga.Cells
            End Get
        End Property

        ''' <summary>The check box of column 0.</summary>
        Public Property CheckState As RowCheckState
            Get
                Return If(Riga.Cells(0).Value = True, RowCheckState.Checked, RowCheckState.Unchecked)
            End Get
            Set(ByVal value As RowCheckState)
                Riga.Cells(0).Value = (value = RowCheckState.Checked)
            End Set
        End Property

        ' The cells take their values at once, so an edit needs no preparing.
        Public Sub BeginEdit()
        End Sub

        Public Sub EndEdit()
            If Riga.DataGridView IsNot Nothing Then Riga.DataGridView.EndEdit()
        End Sub
    End Class
End Namespace
