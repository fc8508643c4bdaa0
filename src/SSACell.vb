Imports XLImport
''' <summary>
''' Grid cell for one slot of a worksheet. Slots where the sheet has no cell keep XLCell Nothing
''' and show an empty cell.
''' </summary>
Public Class SSACell
    Inherits GrayBoxGrid.SimpleCell

    Private lclXLCell As XLCell = Nothing
    Private lclisSimilar As Boolean = False

    ''' <summary>
    ''' Setting shows the cell's value text ("" when it has none) and stores the cell in Tag as well.
    ''' </summary>
    Public Property XLCell() As XLCell
        Get
            Return lclXLCell
        End Get
        Set(ByVal Value As XLCell)
            lclXLCell = Value
            CellValue = CStr(If(Value.Value, ""))
            Tag = Value
        End Set
    End Property
    ''' <summary>
    ''' Marks a cell whose formula matches the audited cell's; it is drawn highlighted.
    ''' </summary>
    Public Property isSimilar() As Boolean
        Get
            Return lclisSimilar
        End Get
        Set(ByVal value As Boolean)
            lclisSimilar = value
        End Set
    End Property
    ''' <summary>
    ''' The compared file's content of this cell where it differs, else "".
    ''' </summary>
    Public ReadOnly Property OldValue() As String
        Get
            If lclXLCell Is Nothing Then Return ""
            Return lclXLCell.OldValue
        End Get
    End Property

    ''' <summary>
    ''' Similar cells get a khaki background. The marks of CellMarks are painted over cells that
    ''' hold an XLCell.
    ''' </summary>
    Default Overrides ReadOnly Property toBitMap(ByVal G As System.Drawing.Graphics) As System.Drawing.Bitmap
        Get
            If isSimilar Then
                Style.BackColor = Brushes.Khaki
            Else
                Style.BackColor = Brushes.White
            End If
            Dim Results As Bitmap = MyBase.toBitMap(G)
            If lclXLCell IsNot Nothing Then
                Dim R As New Rectangle(0, 0, Results.Width, Results.Height)
                Using SrcG As Graphics = Graphics.FromImage(Results)
                    With lclXLCell
                        CellMarks.DrawIndicators(R, SrcG, .hasConstant, .hasError, .hasExternalFileRef, .hasExternalSheetRef)
                        CellMarks.DrawChanges(R, SrcG, .FormulaChanged, .ConstantChanged, .wasInserted)
                    End With
                End Using
            End If
            Return Results
        End Get
    End Property
End Class
