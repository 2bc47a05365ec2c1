' Stand-in for the ComponentOne C1FlexGridClassic grid: only the members this project calls.
Option Strict Off
Option Explicit On

Namespace Global.C1.Win.C1FlexGrid

    Public Enum AggregateEnum
        None = 0
        Sum = 1
    End Enum

End Namespace

Namespace Global.C1.Win.C1FlexGrid.Classic

    Public Enum AlignmentSettings
        flexAlignLeftCenter = 1
        flexAlignRightCenter = 7
        flexAlignGeneral = 9
    End Enum

    ''' <summary>
    ''' A DataGridView that is addressed the classic way: row 0 is the fixed row holding the column
    ''' captions (shown as the column headers), data rows are 1 .. Rows - 1, columns are 0 .. Cols - 1.
    ''' </summary>
    Public Class C1FlexGridClassic
        Inherits System.Windows.Forms.DataGridView

        Public Sub New()
            AllowUserToAddRows = False
            AllowUserToDeleteRows = False
            RowHeadersVisible = False
            [ReadOnly] = True
        End Sub

        ''' <summary>Row 0 is always the fixed caption row.</summary>
        Public ReadOnly Property FixedRows() As Integer
            Get
                Return 1
            End Get
        End Property

        ''' <summary>Rows including the caption row; setting 1 (or less) leaves only the captions.</summary>
        Public Shadows Property Rows() As Integer
            Get
                Return MyBase.Rows.Count + 1
            End Get
            Set(ByVal value As Integer)
                Dim liData As Integer = System.Math.Max(value - 1, 0)
                If liData > 0 AndAlso Columns.Count = 0 Then Cols = 1
                Do While MyBase.Rows.Count > liData
                    MyBase.Rows.RemoveAt(MyBase.Rows.Count - 1)
                Loop
                If MyBase.Rows.Count < liData Then MyBase.Rows.Add(liData - MyBase.Rows.Count)
            End Set
        End Property

        Public Property Cols() As Integer
            Get
                Return Columns.Count
            End Get
            Set(ByVal value As Integer)
                Dim loCol As System.Windows.Forms.DataGridViewTextBoxColumn
                Do While Columns.Count > System.Math.Max(value, 0)
                    Columns.RemoveAt(Columns.Count - 1)
                Loop
                Do While Columns.Count < value
                    loCol = New System.Windows.Forms.DataGridViewTextBoxColumn()
                    loCol.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
                    Columns.Add(loCol)
                Loop
            End Set
        End Property

        Public Property ColWidth(ByVal piCol As Integer) As Integer
            Get
                Return Columns(piCol).Width
            End Get
            Set(ByVal value As Integer)
                Columns(piCol).Width = value
            End Set
        End Property

        ''' <summary>
        ''' Only two alignments are told apart here: every other alignment is set and read back as
        ''' flexAlignGeneral, while the C1 grid keeps values such as the centred ones.
        ''' </summary>
        Public Property ColAlignment(ByVal piCol As Integer) As AlignmentSettings
            Get
                Select Case Columns(piCol).DefaultCellStyle.Alignment
                    Case System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
                        Return AlignmentSettings.flexAlignRightCenter
                    Case System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
                        Return AlignmentSettings.flexAlignLeftCenter
                    Case Else
                        Return AlignmentSettings.flexAlignGeneral
                End Select
            End Get
            Set(ByVal value As AlignmentSettings)
                Dim liAlign As System.Windows.Forms.DataGridViewContentAlignment
                Select Case value
                    Case AlignmentSettings.flexAlignRightCenter
                        liAlign = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
                    Case AlignmentSettings.flexAlignLeftCenter
                        liAlign = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
                    Case Else
                        liAlign = System.Windows.Forms.DataGridViewContentAlignment.NotSet
                End Select
                Columns(piCol).DefaultCellStyle.Alignment = liAlign
                Columns(piCol).HeaderCell.Style.Alignment = liAlign
            End Set
        End Property

        ''' <summary>Appends one row; the line's tab-separated fields fill the columns from 0.</summary>
        Public Sub AddItem(ByVal psLine As String)
            Dim lsFields() As String = Split(psLine & "", vbTab)
            Dim liRow As Integer
            Dim liCol As Integer

            If Columns.Count < lsFields.Length Then Cols = lsFields.Length
            liRow = MyBase.Rows.Add()
            For liCol = 0 To lsFields.Length - 1
                MyBase.Rows(liRow).Cells(liCol).Value = lsFields(liCol)
            Next
        End Sub

        ''' <summary>The cell at (row, col); row 0 is the caption of the column.</summary>
        Default Public Shadows Property Item(ByVal piRow As Integer, ByVal piCol As Integer) As Object
            Get
                If piRow = 0 Then Return Columns(piCol).HeaderText
                Return MyBase.Rows(piRow - 1).Cells(piCol).Value
            End Get
            Set(ByVal value As Object)
                If piRow = 0 Then
                    Columns(piCol).HeaderText = CStr(value & "")
                Else
                    MyBase.Rows(piRow - 1).Cells(piCol).Value = value
                End If
            End Set
        End Property

        ''' <summary>Sum of the numeric cells in the range (corners in any order); other cells count 0.</summary>
        Public Function Aggregate(ByVal piFunction As C1.Win.C1FlexGrid.AggregateEnum, ByVal piRow1 As Integer, ByVal piCol1 As Integer, ByVal piRow2 As Integer, ByVal piCol2 As Integer) As Double
            Dim ldSum As Double = 0
            Dim loValue As Object
            Dim liRow As Integer
            Dim liCol As Integer

            ' Any function but Sum gives 0 here, whereas the C1 grid also computes others such as
            ' Average or Max.
            If piFunction <> C1.Win.C1FlexGrid.AggregateEnum.Sum Then Return 0
            For liRow = System.Math.Min(piRow1, piRow2) To System.Math.Max(piRow1, piRow2)
                For liCol = System.Math.Min(piCol1, piCol2) To System.Math.Max(piCol1, piCol2)
                    loValue = Item(liRow, liCol)
                    If IsNumeric(loValue) Then ldSum += CDbl(loValue)
                Next
            Next
            Return ldSum
        End Function

    End Class

End Namespace
