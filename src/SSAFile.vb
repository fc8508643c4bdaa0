' Shows one workbook for auditing. Each sheet becomes an SSASheet grid: the sheets form a strip of
' thumbnails across the top, and the selected sheet is enlarged below. Grids for range names and
' external file links are added only when the workbook has them. Each grid is rendered into a
' cached bitmap, and the bitmaps are painted onto the control through the shared Graphics in lclG.
' Clicking a cell or range name runs AUDITOBJECT, which walks dependents and precedents to a set
' depth and draws curved arrows, with small markers for targets scrolled out of view. Keyboard,
' mouse wheel and a 250 ms hover timer drive sheet selection, scrolling, zoom and tooltips.
Imports System.Drawing.Drawing2D
Imports XLImport
Imports GrayBoxGrid
Public Class SSAFile
    ''' <summary>
    ''' Passed to XLFile.Compareto as its second argument when a comparison file is set; nothing
    ''' here changes it.
    ''' </summary>
    Private USEINSERTDELETEEVENTS As Boolean = False

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

#Region " Global Variables "
    ''' <summary>
    ''' The workbook being shown; Nothing until File or SetFileObjects supplies one. The layout,
    ''' drawing and hit-test routines do nothing while it is Nothing.
    ''' </summary>
    Private lclXLFile As XLFile = Nothing
    ''' <summary>
    ''' One grid per worksheet, indexed like lclXLFile.Sheet(i) and like SheetBitMaps; the entry at
    ''' lclSelectedSheet is the enlarged one.
    ''' </summary>
    Private lclSheets() As SSASheet
    ''' <summary>
    ''' Created only when the workbook has range names (this grid) or external links (the next one);
    ''' otherwise they stay Nothing, so the drawing and hit-test code checks them before use.
    ''' </summary>
    Private lclRangeNameGrid As SSARangeNames = Nothing
    Private lclFileLinksGrid As SSAFileList = Nothing

    ''' <summary>
    ''' Index of the enlarged sheet. SelectSheet treats -1 as no selection, but the default enlarges
    ''' the first sheet.
    ''' </summary>
    Private lclSelectedSheet As Integer = 0 'First sheet
    ''' <summary>
    ''' Maximum depth of the dependent and precedent walks. Level 1 is the clicked item's direct
    ''' links, so 3 follows links up to three steps away.
    ''' </summary>
    Private lclDepLevels As Integer = 3
    Private lclPrecLevels As Integer = 3
    Private lclCompareFile As XLFile = Nothing
    Private lclFileName As String = ""
    Private lclErrorFile As String = ""
    ''' <summary>
    ''' Insert/delete change-log items for the span between the compare file's and the current
    ''' file's last write dates; filled by the two-file SetFileObjects.
    ''' </summary>
    Private lclChangeLog As XLChangeLog = Nothing
    ''' <summary>
    ''' When lclGroupDep is True, dependents are collapsed through CommonFns.CollapseDependents.
    ''' When lclGroupPrec is False, precedents are expanded through CommonFns.UnCollapsePrecedents.
    ''' With these defaults both lists are used as delivered.
    ''' </summary>
    Private lclGroupDep As Boolean = False
    Private lclGroupPrec As Boolean = True
    ''' <summary>
    ''' Graphics for the control surface, shared by all drawing routines. NewDraw, InitializeBitMaps
    ''' and SelectSheet each dispose it and create a new one, so no other code should hold on to an
    ''' old instance.
    ''' </summary>
    Private lclG As Graphics = Nothing

    ''' <summary>
    ''' Cached renderings: SheetBitMaps(i) belongs to lclSheets(i), FileBitMap is drawn at the
    ''' file-links grid and RangeBitMap at the range-name grid. Drawing copies these images instead
    ''' of painting the grids directly.
    ''' </summary>
    Private SheetBitMaps() As Bitmap
    Private FileBitMap As Bitmap = Nothing
    Private RangeBitMap As Bitmap = Nothing
#End Region
#Region " Property Procedures "
    ''' <summary>
    ''' Assigning a workbook rebuilds the grids and bitmaps and starts the hover timer through
    ''' SetFileObjects. Assigning Nothing only clears the field and leaves the old grids in place.
    ''' </summary>
    Public Property File() As XLFile
        Get
            Return lclXLFile
        End Get
        Set(ByVal value As XLFile)
            lclXLFile = value
            If value IsNot Nothing Then SetFileObjects(value)
        End Set
    End Property
    Public Property FileName() As String
        Get
            Return lclFileName
        End Get
        Set(ByVal value As String)
            lclFileName = value
        End Set
    End Property
    ''' <summary>
    ''' Runs the two-file SetFileObjects only when both a workbook and a compare file are present,
    ''' so File must be set before CompareFile for the comparison to happen.
    ''' </summary>
    Public Property CompareFile() As XLFile
        Get
            Return lclCompareFile
        End Get
        Set(ByVal value As XLFile)
            lclCompareFile = value
            If lclXLFile IsNot Nothing And value IsNot Nothing Then SetFileObjects(lclXLFile, value)
        End Set
    End Property
#End Region
    ''' <summary>
    ''' Builds the sheet grids first, because the range and file grids are placed relative to
    ''' lclSheets(lclSelectedSheet). It then renders the bitmaps and starts sampling the mouse every
    ''' 250 ms for hover tooltips.
    ''' </summary>
    Public Sub SetFileObjects(ByVal X As XLFile)
        lclXLFile = X
        InitializeSheets()
        InitializeRangeandFileLinks()
        InitializeBitMaps()
        lclTimer.Interval = 250
        lclTimer.Start()
    End Sub
    ''' <summary>
    ''' Fetches the insert/delete change-log items between the two files' last write dates and runs
    ''' Compareto on the current workbook. Only then does it build the grids, bitmaps and timer in
    ''' the same order as the single-file overload.
    ''' </summary>
    Public Sub SetFileObjects(ByVal X As XLFile, ByVal Compare As XLFile)
        lclXLFile = X
        lclCompareFile = Compare
        lclChangeLog = lclXLFile.ChangeLog.GetInsertDeleteItems(lclCompareFile.LastWriteDate, lclXLFile.LastWriteDate)
        lclXLFile.Compareto(lclCompareFile, USEINSERTDELETEEVENTS)

        InitializeSheets()
        InitializeRangeandFileLinks()
        InitializeBitMaps()

        lclTimer.Interval = 250
        lclTimer.Start()
    End Sub
    ''' <summary>
    ''' Creates one grid per sheet. Thumbnails share the control width equally, at least 5 px each,
    ''' along the top. The selected sheet gets three quarters of the width and height, centred below
    ''' the strip. For an 800x600 control with 4 sheets, Wid = 200: the selected grid is 600 wide,
    ''' 440 high, at Left 100 and Top 155, and the others are 200x150 at Top 2.
    ''' </summary>
    Private Sub InitializeSheets()
        If lclXLFile IsNot Nothing Then
            Dim X As Integer = 0
            ' / is floating division, and assigning the result to an Integer rounds to nearest
            ' with ties to even, so 802/4 = 200.5 becomes 200.
            Dim Wid As Integer = Me.Width / lclXLFile.SheetCount
            If Wid < 5 Then Wid = 5
            ReDim lclSheets(0 To lclXLFile.SheetCount - 1)
            For i As Integer = 0 To lclXLFile.SheetCount - 1
                Dim S As New SSASheet
                With S
                    .Sheet = lclXLFile.Sheet(i)
                    .SheetNumber = i
                    If i = lclSelectedSheet Then
                        .Width = (Me.Width * 3) / 4
                        .Height = (Me.Height * 3) / 4 - 10
                        .Left = (Me.Width - .Width) / 2
                        .Top = (Me.Height / 4) + 5
                    Else
                        .Left = X
                        .Top = 2
                        .Width = Wid
                        .Height = Me.Height / 4
                    End If
                    .TitleStyle.StringFormat.Alignment = StringAlignment.Center
                    .BorderColor = Color.Gray
                    .BorderWidth = 1
                    .ZoomtoFit()
                End With
                lclSheets(i) = S
                ' X advances for the selected index too, so that sheet's slot in the strip stays
                ' empty.
                X = X + Wid
            Next
        End If
    End Sub

    ''' <summary>
    ''' The range-name grid sits right of the enlarged sheet and reaches to 10 px short of the
    ''' control's edge. The file-links grid starts at the left edge, is as wide as the gap before
    ''' the enlarged sheet less 10 px, and is half the control's height. In the 800x600 example, the
    ''' range grid is at Left 701, 89 wide and 440 high; the file grid is 90 wide and 300 high; both
    ''' sit at Top 155.
    ''' </summary>
    Private Sub InitializeRangeandFileLinks()
        If lclXLFile IsNot Nothing Then
            ' Both grids are dropped first, so a workbook with no names or links ends up with
            ' Nothing rather than the previous workbook's grids.
            lclRangeNameGrid = Nothing
            lclFileLinksGrid = Nothing
            If lclXLFile.RangeNames.Count > 0 Then
                lclRangeNameGrid = New SSARangeNames
                With lclRangeNameGrid
                    .RangeNames = lclXLFile.RangeNames
                    .Left = lclSheets(lclSelectedSheet).Right + 1
                    .Top = lclSheets(lclSelectedSheet).Top
                    .Width = Me.Width - .Left - 10
                    .Height = lclSheets(lclSelectedSheet).Height
                    .ColumnWidth(0) = .Width - 2
                    .BorderWidth = 1
                    .BorderColor = Color.Gray
                End With
            End If
            If lclXLFile.ExternalFileNames.Count > 0 Then
                lclFileLinksGrid = New SSAFileList
                With lclFileLinksGrid
                    .FileNames = lclXLFile.ExternalFileNames
                    .Left = 1
                    .Top = lclSheets(lclSelectedSheet).Top
                    .Width = lclSheets(lclSelectedSheet).Left - 10
                    .Height = Me.Height / 2
                    .ColumnWidth(0) = .Width - 4
                    .BorderWidth = 1
                    .BorderColor = Color.Gray
                End With
            End If
        End If
    End Sub

    ''' <summary>
    ''' Resizes and moves the existing grids with the same formulas as the two Initialize routines,
    ''' without creating new ones. NewDraw(True) calls it before rendering the bitmaps again.
    ''' </summary>
    Private Sub PositionObjects()
        If lclXLFile IsNot Nothing Then
            Dim X As Integer = 0
            Dim Wid As Integer = Me.Width / lclSheets.Length
            If Wid < 5 Then Wid = 5
            For i As Integer = 0 To lclSheets.Length - 1
                With lclSheets(i)
                    If i = lclSelectedSheet Then
                        .Width = (Me.Width * 3) / 4
                        .Height = (Me.Height * 3) / 4 - 10
                        .Left = (Me.Width - .Width) / 2
                        .Top = (Me.Height / 4) + 5
                    Else
                        .Left = X
                        .Top = 2
                        .Width = Wid
                        .Height = Me.Height / 4
                    End If
                End With
                X = X + Wid
            Next
        End If

        If lclRangeNameGrid IsNot Nothing Then
            With lclRangeNameGrid
                .Left = lclSheets(lclSelectedSheet).Right + 1
                .Top = lclSheets(lclSelectedSheet).Top
                .Width = Me.Width - .Left - 10
                .Height = lclSheets(lclSelectedSheet).Height
                .ColumnWidth(0) = .Width - 2
            End With
        End If
        If lclFileLinksGrid IsNot Nothing Then
            With lclFileLinksGrid
                .Left = 1
                .Top = lclSheets(lclSelectedSheet).Top
                .Width = lclSheets(lclSelectedSheet).Left - 2
                .Height = Me.Height / 2
                .ColumnWidth(0) = .Width - 4
            End With
        End If
    End Sub

#Region " Auditing Levels "
    ''' <summary>
    ''' SetDependents and SetPrecedents read these limits on every call, so a change takes effect at
    ''' the next audit.
    ''' </summary>
    Public Property DependentsLevels() As Integer
        Get
            Return lclDepLevels
        End Get
        Set(ByVal value As Integer)
            lclDepLevels = value
        End Set
    End Property
    Public Property PrecedentsLevels() As Integer
        Get
            Return lclPrecLevels
        End Get
        Set(ByVal value As Integer)
            lclPrecLevels = value
        End Set
    End Property
    Public Property GroupDependents() As Boolean
        Get
            Return lclGroupDep
        End Get
        Set(ByVal value As Boolean)
            lclGroupDep = value
        End Set
    End Property
    Public Property GroupPrecedents() As Boolean
        Get
            Return lclGroupPrec
        End Get
        Set(ByVal value As Boolean)
            lclGroupPrec = value
        End Set
    End Property
    ''' <summary>
    ''' Path handed to ErrorHandler when an audited link cannot be found; the warning box shown
    ''' after such an audit points the user to it.
    ''' </summary>
    Public Property ErrorFile() As String
        Get
            Return lclErrorFile
        End Get
        Set(ByVal value As String)
            lclErrorFile = value
        End Set
    End Property
#End Region
#Region " Drawing Routines "
    ''' <summary>
    ''' Stops the hover timer so that no further ticks run once the control is disposed.
    ''' </summary>
    Private Sub SSAFile_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        lclTimer.Stop()
    End Sub
    ''' <summary>
    ''' Repaints through NewDraw, which draws with its own Graphics from CreateGraphics instead of
    ''' e.Graphics and reuses the cached bitmaps without moving anything.
    ''' </summary>
    Private Sub SSAFile_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        NewDraw(False)
    End Sub
    ''' <summary>
    ''' Gets a fresh Graphics and, when Reposition is True (F5), recomputes layout and bitmaps. It
    ''' then clears the surface to BackColor and draws the sheet bitmaps, then the range and file
    ''' grids on top. Anything drawn straight onto the surface before, such as audit arrows, is
    ''' wiped by the Clear.
    ''' </summary>
    Public Sub NewDraw(ByVal Reposition As Boolean)
        If lclXLFile IsNot Nothing Then
            If lclG IsNot Nothing Then lclG.Dispose()
            lclG = Me.CreateGraphics
            If Reposition = True Then
                PositionObjects()
                InitializeBitMaps()
            End If
            lclG.Clear(Me.BackColor)

            For i As Integer = 0 To lclSheets.Length - 1
                DrawSheetBitMap(i, lclG)
            Next
            RefreshRngandFileBitMaps()
            If lclRangeNameGrid IsNot Nothing Then DrawBitmap(RangeBitMap, lclRangeNameGrid.Left, lclRangeNameGrid.Top, lclG)
            If lclFileLinksGrid IsNot Nothing Then DrawBitmap(FileBitMap, lclFileLinksGrid.Left, lclFileLinksGrid.Top, lclG)
        End If
    End Sub

    ''' <summary>
    ''' Needs lclSheets already built for the current workbook. It renders every sheet bitmap and
    ''' then the side-grid bitmaps.
    ''' </summary>
    Private Sub InitializeBitMaps()
        If lclG IsNot Nothing Then lclG.Dispose()
        lclG = Me.CreateGraphics
        If lclXLFile IsNot Nothing Then
            ReDim SheetBitMaps(0 To lclSheets.Count)
            For i As Integer = 0 To lclSheets.Count - 1
                RefreshSheetBitmap(i)
            Next
            RefreshRngandFileBitMaps()
        End If
    End Sub

    ''' <summary>
    ''' The selected sheet's title uses size 10 and the thumbnails use 6.
    ''' </summary>
    Private Sub SetTitleFontSize(ByVal SheetNo As Integer)
        If SheetNo = lclSelectedSheet Then
            lclSheets(SheetNo).TitleStyle.FontSize = 10
        Else
            lclSheets(SheetNo).TitleStyle.FontSize = 6
        End If
    End Sub
    ''' <summary>
    ''' Copies one sheet's cached bitmap to its grid's top-left corner.
    ''' </summary>
    Private Sub DrawSheetBitMap(ByVal SheetNo As Integer, ByVal G As Graphics)
        DrawBitmap(SheetBitMaps(SheetNo), lclSheets(SheetNo).Left, lclSheets(SheetNo).Top, G)
    End Sub
    ''' <summary>
    ''' Draws only when X is left of Me.Left + Me.Width; Y is not tested.
    ''' </summary>
    Private Sub DrawBitmap(ByVal BM As Bitmap, ByVal X As Integer, ByVal Y As Integer, ByVal G As Graphics)
        If X < Me.Left + Me.Width Then
            G.DrawImage(BM, X, Y)
        End If
    End Sub
#End Region
    ''' <summary>
    ''' Modifier state from the last key event. It is kept here because MouseWheel reads lclCtrl and
    ''' lclShift, and mouse arguments carry no modifier flags.
    ''' </summary>
    Private lclCtrl As Boolean = False
    Private lclAlt As Boolean = False
    Private lclShift As Boolean = False
    ''' <summary>
    ''' F5 rebuilds layout and bitmaps. Ctrl+PageUp and Ctrl+PageDown step the selected sheet with
    ''' wrap-around, so PageUp on sheet 0 goes to the last sheet. Any other key goes to the selected
    ''' sheet's HandleKeyDown, and that sheet is then re-rendered and drawn whether or not it used
    ''' the key.
    ''' </summary>
    Public Sub SSAFile_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        lclCtrl = e.Control
        lclAlt = e.Alt
        lclShift = e.Shift
        Select Case e.KeyCode
            Case Keys.F5
                NewDraw(True)
                e.Handled = True
            Case Keys.PageUp
                If lclCtrl Then
                    If lclSelectedSheet = 0 Then
                        SelectSheet(lclSheets.Count - 1)
                    Else
                        SelectSheet(lclSelectedSheet - 1)
                    End If
                    e.Handled = True
                End If
            Case Keys.PageDown
                If lclCtrl Then
                    If lclSelectedSheet = lclSheets.Count - 1 Then
                        SelectSheet(0)
                    Else
                        SelectSheet(lclSelectedSheet + 1)
                    End If
                    e.Handled = True
                End If
        End Select
        If e.Handled = False Then
            e.Handled = lclSheets(lclSelectedSheet).HandleKeyDown(e.KeyCode, lclCtrl, lclAlt, lclShift)
            RefreshSheetBitmap(lclSelectedSheet)
            DrawSheetBitMap(lclSelectedSheet, lclG)
        End If
    End Sub
    ''' <summary>
    ''' After a character key that nothing else handled, the selected sheet is re-rendered and
    ''' redrawn.
    ''' </summary>
    Public Sub SSAFile_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        If e.Handled = False Then
            RefreshSheetBitmap(lclSelectedSheet)
            DrawSheetBitMap(lclSelectedSheet, lclG)
        End If
    End Sub
    ''' <summary>
    ''' Refreshes the modifier flags on release, so letting go of Ctrl ends wheel zooming.
    ''' </summary>
    Public Sub SSAFile_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        lclCtrl = e.Control
        lclAlt = e.Alt
        lclShift = e.Shift
    End Sub
    ''' <summary>
    ''' Marks the arrow keys as input keys so they raise KeyDown here instead of moving focus to
    ''' another control.
    ''' </summary>
    Private Sub SSAFile_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles Me.PreviewKeyDown
        Select Case e.KeyCode
            Case Keys.Up, Keys.Down, Keys.Left, Keys.Right
                e.IsInputKey = True
        End Select
    End Sub
#Region " Mouse Events "
    ''' <summary>
    ''' Acts on whatever lies under the cursor. A cell of the enlarged sheet is selected and
    ''' audited, and a thumbnail becomes the selected sheet. An off-screen marker scrolls its owning
    ''' grid to the target, and a range-name cell is selected and audited. Clicks on the file-links
    ''' grid do nothing.
    ''' </summary>
    Private Sub SSAFile_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseClick
        ' Uses the current cursor position converted to client coordinates, which is what
        ' GetMouseObject and GetCellAt compare against.
        Dim Obj As Object = GetMouseObject(Me.PointToClient(MousePosition))
        If TypeOf (Obj) Is SSASheet Then
            With CType(Obj, SSASheet)
                If .SheetNumber = lclSelectedSheet Then
                    Dim C As Object
                    C = .GetCellAt(Me.PointToClient(MousePosition))
                    If C IsNot Nothing Then
                        Dim SC As SSACell = CType(C, SSACell)

                        ' The previous selection and audit markings are cleared before the new
                        ' cell is selected; AUDITOBJECT clears the audit settings once more
                        ' itself.
                        .ClearSelection(lclG)
                        lclSheets(lclSelectedSheet).ClearClickAuditSettings()

                        .SelectCell(SC, True, lclG)
                        AUDITOBJECT(SC)
                    End If
                Else
                    SelectSheet(.SheetNumber)
                End If
            End With
        ElseIf TypeOf Obj Is SSAOffscreenRef Then
            With CType(Obj, SSAOffscreenRef)
                ' A marker records its owning grid in Parent. A sheet marker carries Row and
                ' Column for ScrollTo, and a range-name marker carries RangeName.
                Dim P As GBGrid2 = .Parent
                If TypeOf (P) Is SSASheet Then
                    With CType(P, SSASheet)
                        .ScrollTo(CType(Obj, SSAOffscreenRef).Row, CType(Obj, SSAOffscreenRef).Column)
                        RefreshSheetBitmap(.SheetNumber)
                        DrawSheetBitMap(.SheetNumber, lclG)
                    End With
                ElseIf TypeOf P Is SSARangeNames Then
                    With CType(P, SSARangeNames)
                        .ScrollToRangeName(CType(Obj, SSAOffscreenRef).RangeName)
                        RefreshRngandFileBitMaps()
                        DrawBitmap(RangeBitMap, lclRangeNameGrid.Left, lclRangeNameGrid.Top, lclG)
                    End With
                End If
            End With
        ElseIf TypeOf Obj Is SSAFileList Then

        ElseIf TypeOf Obj Is SSARangeNames Then
            ' A range name is selected, re-rendered and audited in the same way as a sheet cell.
            Dim C As iCell
            Dim Pos As Point = Me.PointToClient(MousePosition)
            C = lclRangeNameGrid.GetCellAt(Pos)
            If C IsNot Nothing Then
                lclRangeNameGrid.ClearSelection(lclG)
                lclRangeNameGrid.SelectCell(C, True, lclG)
                RefreshRngandFileBitMaps()
                DrawBitmap(RangeBitMap, lclRangeNameGrid.Left, lclRangeNameGrid.Top, lclG)
                AUDITOBJECT(C)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Acts on the grid under the cursor, not only on the selected sheet. Scroll amounts are
    ''' negated, so rolling forward (positive Delta) scrolls back. One notch of 120 gives
    ''' ScrollBy(-20) with Shift and ScrollBy(-3) without.
    ''' </summary>
    Private Sub SSAFile_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseWheel
        Dim Obj As Object = GetMouseObject(Me.PointToClient(MousePosition))
        If TypeOf (Obj) Is SSASheet Then
            Dim S As SSASheet = CType(Obj, SSASheet)

            If lclCtrl Then
                ' Only the sign of the wheel delta counts, so each event changes zoom by exactly
                ' 0.05; a Delta of 240 still adds only 0.05.
                S.Zoom = S.Zoom + (0.05 * Math.Sign(e.Delta / 120))
            ElseIf lclShift Then
                S.ScrollBy(-e.Delta / 6, 0)
            Else
                S.ScrollBy(-e.Delta / 40, 0)
            End If
            RefreshSheetBitmap(S.SheetNumber)
            DrawSheetBitMap(S.SheetNumber, lclG)
        ElseIf TypeOf (Obj) Is SSAOffscreenRef Then

        ElseIf TypeOf (Obj) Is SSAFileList Then
            ' The file-links grid has no Shift speed-up and always scrolls by Delta/40.
            lclFileLinksGrid.ScrollBy(-e.Delta / 40, 0)
            RefreshRngandFileBitMaps()
            DrawBitmap(FileBitMap, lclFileLinksGrid.Left, lclFileLinksGrid.Top, lclG)
        ElseIf TypeOf (Obj) Is SSARangeNames Then
            If lclShift Then
                lclRangeNameGrid.ScrollBy(-e.Delta / 6, 0)
            Else
                lclRangeNameGrid.ScrollBy(-e.Delta / 40, 0)
            End If
            RefreshRngandFileBitMaps()
            DrawBitmap(RangeBitMap, lclRangeNameGrid.Left, lclRangeNameGrid.Top, lclG)
        End If
    End Sub
#End Region
    ''' <summary>
    ''' Returns the object under Pos, in control coordinates, checked in this order: off-screen
    ''' markers first (they are painted over the grids), then the range-name grid, the file-links
    ''' grid, and each sheet in index order. Edges count as inside. It returns Nothing when no
    ''' workbook is loaded or nothing is hit.
    ''' </summary>
    Private Function GetMouseObject(ByVal Pos As Point) As Object
        If lclXLFile IsNot Nothing Then
            ' lclHiddenCells holds the markers of the latest audit; AUDITOBJECT replaces the list
            ' each time.
            If lclHiddenCells IsNot Nothing AndAlso lclHiddenCells.Count > 0 Then
                For i As Integer = 0 To lclHiddenCells.Count - 1
                    Dim C As SSAOffscreenRef = CType(lclHiddenCells(i), SSAOffscreenRef)
                    If C.Left <= Pos.X And C.Right >= Pos.X And C.Top <= Pos.Y And C.Bottom >= Pos.Y Then Return C
                Next
            End If

            If lclRangeNameGrid IsNot Nothing AndAlso (lclRangeNameGrid.Left <= Pos.X And lclRangeNameGrid.Right >= Pos.X And lclRangeNameGrid.Top <= Pos.Y And lclRangeNameGrid.Bottom >= Pos.Y) Then
                Return lclRangeNameGrid
            End If
            If lclFileLinksGrid IsNot Nothing AndAlso (lclFileLinksGrid.Left <= Pos.X And lclFileLinksGrid.Right >= Pos.X And lclFileLinksGrid.Top <= Pos.Y And lclFileLinksGrid.Bottom >= Pos.Y) Then
                Return lclFileLinksGrid
            End If

            For i As Integer = 0 To lclSheets.Length - 1
                With lclSheets(i)
                    If .Left <= Pos.X And .Right >= Pos.X And .Top <= Pos.Y And .Bottom >= Pos.Y Then
                        Return lclSheets(i)
                    End If
                End With
            Next
        End If
        Return Nothing
    End Function
#Region " Sheet Movement Routines "
    ''' <summary>
    ''' Moves the enlarged sheet back to a strip slot and redraws it small, then blanks the new
    ''' sheet's thumbnail in white and enlarges it to the same box InitializeSheets uses. The old
    ''' sheet's slot is its index times an equal share of the width, at Top 0. With an 800x600
    ''' control and 4 sheets, leaving sheet 2 puts it at Left 400, 200 wide and 150 high. The side
    ''' grids keep their positions.
    ''' </summary>
    Private Sub SelectSheet(ByVal NewSheet As Integer)
        If lclG IsNot Nothing Then lclG.Dispose()
        lclG = CreateGraphics()
        Dim R As Rectangle
        If lclSelectedSheet <> -1 Then
            With lclSheets(lclSelectedSheet)
                .Left = lclSelectedSheet * (Me.Width / lclSheets.Length)
                .Top = 0
                .Width = Me.Width / lclSheets.Length
                .Height = (Me.Height / 4)
            End With
            RefreshSheetBitmap(lclSelectedSheet)
            DrawSheetBitMap(lclSelectedSheet, lclG)
        End If

        lclSelectedSheet = NewSheet


        If lclSelectedSheet <> -1 Then
            With lclSheets(lclSelectedSheet)
                R = New Rectangle(.Left, .Top, .Width, .Height)
                ' Blanks the thumbnail image still showing in the strip, since the enlarged grid
                ' is drawn in a different place.
                lclG.FillRectangle(Brushes.White, R)
                .Width = (Me.Width * 3) / 4
                .Height = (Me.Height * 3) / 4 - 10
                .Left = (Me.Width - .Width) / 2
                .Top = (Me.Height / 4) + 5
            End With
            RefreshSheetBitmap(lclSelectedSheet)
            DrawSheetBitMap(lclSelectedSheet, lclG)
        End If
    End Sub
#End Region
#Region " Timer Code "
    ''' <summary>
    ''' Hover detection: the cursor is sampled every 250 ms (set in SetFileObjects). A tooltip
    ''' appears once two consecutive samples match, and again on each further tick while the cursor
    ''' stays still.
    ''' </summary>
    Private WithEvents lclTimer As New Timer
    Private lclLastMousePosition As New Point
    Private Sub lclTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lclTimer.Tick
        ' Any exception raised while sampling or showing a tooltip is caught and dropped here, so
        ' it does not leave the Tick event.
        Try
            Dim P As Point = Me.PointToClient(MousePosition)

            If P.Equals(lclLastMousePosition) Then
                DoHover(P)
            Else
                lclLastMousePosition = P
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Chooses the tooltip text from what lies under the cursor. A sheet cell shows its A1 address,
    ''' formula and old value, and a blank sheet area shows the sheet name. A marker shows its
    ''' ToolTipText and a file link its SimpleCell's ToolTipText. A range name shows its name,
    ''' formula and old value, placed 100 px left and 20 px down.
    ''' </summary>
    Private Sub DoHover(ByVal Pos As Point)
        Dim Obj As Object = GetMouseObject(Pos)
        If Obj IsNot Nothing Then
            If TypeOf (Obj) Is SSASheet Then
                With CType(Obj, SSASheet)
                    Dim C As Object = .GetCellAt(Pos)
                    If C IsNot Nothing Then
                        If TypeOf (C) Is SSACell Then
                            Dim SC As SSACell = CType(C, SSACell)
                            If SC IsNot Nothing AndAlso SC.XLCell IsNot Nothing Then
                                Dim Msg As String = FormatToolTip(SC.XLCell.Address.AddressA1(SC.XLCell), SC.XLCell.DisplayFormula, SC.OldValue)
                                ShowToolTip(Pos.X + 10, Pos.Y, Msg)
                            End If
                        End If
                    Else
                        ShowToolTip(Pos.X + 10, Pos.Y, .Sheet.SheetName)
                    End If
                End With
            ElseIf TypeOf Obj Is SSAOffscreenRef Then
                With CType(Obj, SSAOffscreenRef)
                    ShowToolTip(Pos.X + 1, Pos.Y, .ToolTipText)
                End With
            ElseIf TypeOf Obj Is SSAFileList Then
                Dim C As iCell
                C = lclFileLinksGrid.GetCellAt(Pos)
                If C IsNot Nothing Then
                    Dim S As SimpleCell = CType(C, SimpleCell)
                    ShowToolTip(Pos.X + 10, Pos.Y, S.ToolTipText)
                End If
            ElseIf TypeOf Obj Is SSARangeNames Then
                Dim C As iCell
                C = lclRangeNameGrid.GetCellAt(Pos)
                If C IsNot Nothing Then
                    Dim RN As XLRangeName = CType(C.Tag, XLRangeName)
                    Dim Msg As String = FormatToolTip(RN.RangeName, RN.DisplayFormula, RN.OldValue)
                    ShowToolTip(Pos.X - 100, Pos.Y + 20, Msg)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Tooltips are placed relative to this control and stay up for 2000 ms.
    ''' </summary>
    Private lclTT As New ToolTip
    Private Sub ShowToolTip(ByVal X As Integer, ByVal Y As Integer, ByVal Value As String)
        lclTT.Show(Value, Me, X, Y, 2000)
    End Sub
    ''' <summary>
    ''' Joins address and formula, adding = only when the display text does not already start with
    ''' one. When an old value exists, it adds a carriage return and "was:" with that value. ("B2",
    ''' "=A1+1", "3") gives "B2=A1+1", then "was:3" on a new line; ("B2", "7", "") gives "B2=7".
    ''' CurrDisp needs at least one character, because its first character is read.
    ''' </summary>
    Private Function FormatToolTip(ByVal CellAddress As String, ByVal CurrDisp As String, ByVal OldDisp As String) As String
        FormatToolTip = CellAddress
        If CurrDisp.Substring(0, 1) = "=" Then
            FormatToolTip = FormatToolTip & CurrDisp
        Else
            FormatToolTip = FormatToolTip & "=" & CurrDisp
        End If
        If OldDisp <> "" Then
            FormatToolTip = FormatToolTip & vbCr & "was:" & OldDisp
        End If
    End Function
#End Region
    ''' <summary>
    ''' Markers created by ConnectHiddenCells during the current audit; GetMouseObject hit-tests
    ''' them and DrawOffscreenReferences paints them.
    ''' </summary>
    Private lclHiddenCells As New ArrayList
    ''' <summary>
    ''' Set by ReportMissingItem. AUDITOBJECT resets it at the start and shows a single warning at
    ''' the end if any lookup failed.
    ''' </summary>
    Private lclHadAuditError As Boolean = False
    ''' <summary>
    ''' Arrowhead shared by the audit pens; each SetPen call replaces it with a new cap.
    ''' </summary>
    Private lclCustomEndCap As Drawing2D.CustomLineCap = Nothing
#Region " Audit Routines "
    ''' <summary>
    ''' The order of steps matters. The marker list is replaced, similar cells are marked, and
    ''' NewDraw clears the surface, so the previous audit's arrows vanish. The new arrows are then
    ''' drawn straight onto lclG, dependents before precedents, under a wait cursor. Markers are
    ''' painted last so they sit above the arrows.
    ''' </summary>
    Private Sub AUDITOBJECT(ByVal C As iCell)
        lclHadAuditError = False
        lclSheets(lclSelectedSheet).ClearClickAuditSettings()
        lclHiddenCells = New ArrayList
        ' Similar-cell marking applies only to sheet cells, not to range names.
        If TypeOf C Is SSACell Then SetSimilar(lclSheets(lclSelectedSheet), C)
        RefreshSheetBitmap(lclSelectedSheet)
        NewDraw(False)
        Me.Cursor = Cursors.WaitCursor
        SetDependents(C, 1)
        SetPrecedents(C, 1)
        DrawOffscreenReferences(lclG)
        Me.Cursor = Cursors.Default
        If lclHadAuditError Then MsgBox("Error occurred with a precedent or dependent.  Please see Error File for more information.", MsgBoxStyle.Exclamation, "Spreadsheet Auditor")
    End Sub
    Private Sub SetSimilar(ByVal S As SSASheet, ByVal C As SSACell)
        ' Skips cells with no underlying XLCell before calling the sheet's SetSimilar.
        If C IsNot Nothing AndAlso C.XLCell IsNot Nothing Then S.SetSimilar(C, lclG)
    End Sub
    ''' <summary>
    ''' Walks dependents depth-first from C, drawing an arrow from C to each target with a pen
    ''' chosen by Level. Visible targets are walked in turn at Level + 1 until DependentsLevels is
    ''' exceeded. Hidden targets get a curve to an edge marker and are not walked further. Items
    ''' that cannot be found go to ReportMissingItem. Level rises by one on each call, so circular
    ''' references still stop at the depth limit.
    ''' </summary>
    Private Sub SetDependents(ByVal C As iCell, ByVal Level As Integer)
        If C IsNot Nothing AndAlso Level <= DependentsLevels Then
            Dim depList As ArrayList = Nothing
            If TypeOf C Is SSACell Then
                Dim XLC As XLCell = C.Tag
                If XLC IsNot Nothing Then depList = XLC.Dependents
            ElseIf TypeOf C Is SSARangeName Then
                Dim RN As XLRangeName = C.Tag
                If RN IsNot Nothing Then depList = RN.Dependents
            End If
            ' Grouping is applied before the loop, so the loop sees either the raw list or the
            ' collapsed one.
            If lclGroupDep Then
                depList = CommonFns.CollapseDependents(depList)
            End If
            If depList IsNot Nothing AndAlso depList.Count > 0 Then
                Dim P As Pen = SetPen(True, Level)
                For i As Integer = 0 To depList.Count - 1
                    ' Items may be XLCell, XLCellRef or XLRangeName; any other type is ignored.
                    If TypeOf depList.Item(i) Is XLCell Then
                        Dim X As XLCell = depList.Item(i)
                        Dim TC As iCell = FindCell(X)
                        If TC IsNot Nothing Then
                            If TC.isVisible Then
                                Dim cell As GraphicsPath = ConnectCells(C, TC)
                                lclG.DrawPath(P, cell)
                                SetDependents(TC, Level + 1)
                            Else
                                Dim cell As GraphicsPath = ConnectHiddenCells(C, TC, P)
                                lclG.DrawPath(P, cell)
                            End If
                        Else
                            ReportMissingItem(C, X, True)
                        End If
                    ElseIf TypeOf depList.Item(i) Is XLCellRef Then
                        Dim CR As XLCellRef = depList.Item(i)
                        If CR.isCell Then
                            Dim TC As iCell = FindCell(CR)
                            If TC IsNot Nothing Then
                                If TC.isVisible Then
                                    Dim cell As GraphicsPath = ConnectCells(C, TC)
                                    lclG.DrawPath(P, cell)
                                    SetDependents(TC, Level + 1)
                                Else
                                    Dim cell As GraphicsPath = ConnectHiddenCells(C, TC, P)
                                    lclG.DrawPath(P, cell)
                                End If
                            Else
                                ReportMissingItem(C, CR, True)
                            End If
                        Else
                            ' A multi-cell reference: its first and last cells define the box.
                            ' When the first cell is on screen, the range is outlined and joined
                            ' by an arrow; otherwise a marker stands in for it. Ranges are not
                            ' walked further.
                            Dim ToCell As ArrayList = CR.toCell

                            If ToCell IsNot Nothing AndAlso ToCell.Count > 0 Then
                                Dim XF As XLCell = ToCell.Item(0)
                                Dim SH As SSASheet = FindSheet(XF.ParentSheet)

                                Dim XL As XLCell = ToCell.Item(ToCell.Count - 1)
                                If SH.isVisibleCell(XF.Address.Row, XF.Address.Column) Then
                                    Dim r As Rectangle = SH.toRectangle(XF.Address.Row, XF.Address.Column, XL.Address.Row, XL.Address.Column, True)
                                    ' toRectangle's result is shifted by the sheet's Left and Top
                                    ' to place the outline in control coordinates.
                                    r = New Rectangle(r.Left + SH.Left, r.Top + SH.Top, r.Width, r.Height)
                                    Dim cell As GraphicsPath = ConnectCells(C, r)
                                    lclG.DrawRectangle(P, r)
                                    lclG.DrawPath(P, cell)
                                Else
                                    Dim FC As iCell = FindCell(XF)
                                    Dim cell As GraphicsPath = ConnectHiddenCells(C, FC, P, True)
                                    lclG.DrawPath(P, cell)
                                End If
                            End If
                        End If
                    ElseIf TypeOf depList.Item(i) Is XLRangeName Then
                        Dim X As XLRangeName = depList.Item(i)
                        ' Names called Print_Area are skipped.
                        If X.RangeName <> "Print_Area" Then
                            Dim TC As SSARangeName = FindRangeName(X.RangeName)
                            If TC IsNot Nothing Then
                                If TC.isVisible Then
                                    Dim cell As GraphicsPath = ConnectCells(C, TC)
                                    lclG.DrawPath(P, cell)
                                    SetDependents(TC, Level + 1)
                                Else
                                    Dim cell As GraphicsPath = ConnectHiddenCells(C, TC, P)
                                    lclG.DrawPath(P, cell)
                                End If
                            Else
                                ReportMissingItem(C, X, True)
                            End If
                        End If
                    End If
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Mirrors SetDependents for inputs: arrows run from each precedent to C, use the orange pens
    ''' and go as deep as PrecedentsLevels. Each item is read as an XLCellRef and handled as a named
    ''' reference, a single cell or a range.
    ''' </summary>
    Private Sub SetPrecedents(ByVal C As iCell, ByVal Level As Integer)
        If C IsNot Nothing AndAlso Level <= PrecedentsLevels Then
            Dim PrecList As ArrayList = Nothing
            Dim P As Pen = SetPen(False, Level)
            If TypeOf C Is SSACell Then
                Dim S As SSACell = C
                If S.XLCell IsNot Nothing Then PrecList = S.XLCell.Precedents
            ElseIf TypeOf C Is SSARangeName Then
                Dim RN As SSARangeName = C
                If RN.XLRangeName IsNot Nothing Then PrecList = RN.XLRangeName.Precedents
            End If
            ' With the default GroupPrec of True the list is used as delivered; turning grouping
            ' off expands it first.
            If lclGroupPrec = False Then
                PrecList = CommonFns.UnCollapsePrecedents(PrecList)
            End If
            If PrecList IsNot Nothing AndAlso PrecList.Count > 0 Then
                For i As Integer = 0 To PrecList.Count - 1
                    Dim CR As XLCellRef = PrecList.Item(i)
                    If CR.RangeName <> "" Then
                        Dim R As XLRangeName = CR.toRangeName
                        If R IsNot Nothing Then
                            ' A named precedent is looked up in the range-name grid under its
                            ' resolved name.
                            Dim TC As iCell = lclRangeNameGrid.FindRangeName(R.RangeName)
                            If TC IsNot Nothing Then
                                If TC.isVisible Then
                                    Dim cell As GraphicsPath = ConnectCells(TC, C)
                                    lclG.DrawPath(P, cell)
                                    SetPrecedents(TC, Level + 1)
                                Else
                                    Dim cell As GraphicsPath = ConnectHiddenCells(TC, C, P)
                                    lclG.DrawPath(P, cell)
                                End If
                            Else
                                ReportMissingItem(C, R, False)
                            End If
                        Else
                            ReportMissingItem(C, CR, False)
                        End If
                    ElseIf CR.isCell Then
                        Dim X As XLCell = CR.toCell
                        Dim TC As iCell = FindCell(X)
                        If TC IsNot Nothing Then
                            If TC.isVisible Then
                                Dim cell As GraphicsPath = ConnectCells(TC, C)

                                lclG.DrawPath(P, cell)
                                SetPrecedents(TC, Level + 1)
                            Else
                                Dim cell As GraphicsPath = ConnectHiddenCells(TC, C, P)
                                lclG.DrawPath(P, cell)
                            End If
                        Else
                            ' A cell that cannot be found is logged only when the reference has no
                            ' File, so references into other workbooks are passed over silently.
                            If CR.File = "" Then
                                ReportMissingItem(C, CR, False)
                            End If
                        End If
                    Else

                        Dim ToCell As ArrayList = CR.toCell

                        If ToCell IsNot Nothing AndAlso ToCell.Count > 0 Then
                            Dim XF As XLCell = ToCell.Item(0)
                            Dim SH As SSASheet = FindSheet(XF.ParentSheet)

                            Dim XL As XLCell = ToCell.Item(ToCell.Count - 1)
                            If SH.isVisibleCell(XF.Address.Row, XF.Address.Column) Then
                                Dim r As Rectangle = SH.toRectangle(XF.Address.Row, XF.Address.Column, XL.Address.Row, XL.Address.Column, True)
                                r = New Rectangle(r.Left + SH.Left, r.Top + SH.Top, r.Width, r.Height)
                                Dim cell As GraphicsPath = ConnectCells(r, C)
                                lclG.DrawRectangle(P, r)
                                lclG.DrawPath(P, cell)
                            Else
                                Dim FC As iCell = FindCell(XF)
                                Dim cell As GraphicsPath = ConnectHiddenCells(FC, C, P, True)
                                lclG.DrawPath(P, cell)
                            End If
                        End If
                    End If
                Next
            End If
        End If
    End Sub


    ''' <summary>
    ''' Paints each marker of this audit. The marker's default member takes the Graphics and returns
    ''' an image, which is drawn at the marker's Left and Top.
    ''' </summary>
    Private Sub DrawOffscreenReferences(ByVal G As Graphics)
        For i As Integer = 0 To lclHiddenCells.Count - 1
            Dim RC As SSAOffscreenRef = lclHiddenCells.Item(i)
            Dim BM As Bitmap = RC(G)
            G.DrawImage(BM, RC.Left, RC.Top)
        Next
    End Sub
    ''' <summary>
    ''' Builds readable labels for both ends: "Sheet!A1" for cells, the name for range names and
    ''' AddressStringA1 for references. It passes them, with ErrorFile and the name of the walk that
    ''' failed, to a new ErrorHandler and then sets lclHadAuditError. The ErrorHandler object is not
    ''' kept.
    ''' </summary>
    Private Sub ReportMissingItem(ByVal SrcCell As iCell, ByVal DestObj As Object, ByVal isDep As Boolean)
        Dim SrcAddr As String = ""
        If TypeOf SrcCell Is SSACell Then
            SrcAddr = CType(SrcCell, SSACell).XLCell.ParentSheet.SheetName & "!" & CType(SrcCell, SSACell).XLCell.Address.AddressA1
        ElseIf TypeOf SrcCell Is SSARangeName Then
            SrcAddr = CType(SrcCell, SSARangeName).XLRangeName.RangeName
        Else
            SrcAddr = "Unknown type " & SrcCell.ToString
        End If

        Dim DestAddr As String = ""
        If TypeOf DestObj Is XLCell Then
            DestAddr = CType(DestObj, XLCell).ParentSheet.SheetName & "!" & CType(DestObj, XLCell).Address.AddressA1
        ElseIf TypeOf DestObj Is XLRangeName Then
            DestAddr = CType(DestObj, XLRangeName).RangeName
        ElseIf TypeOf DestObj Is XLCellRef Then
            DestAddr = CType(DestObj, XLCellRef).AddressStringA1
        ElseIf DestObj Is Nothing Then
            DestAddr = "Unknown type <NOTHING>"
        Else
            DestAddr = "Unknown type " & DestObj.ToString
        End If

        If isDep Then
            Dim e As New ErrorHandler(ErrorFile, "SetDependents", "Missing Item " & DestAddr, "Audit Cell " & SrcAddr, False)
            lclHadAuditError = True
        Else
            Dim e As New ErrorHandler(ErrorFile, "SetPrecedents", "Missing Item " & DestAddr, "Audit Cell " & SrcAddr, False)
            lclHadAuditError = True
        End If
    End Sub
    ''' <summary>
    ''' Works like ConnectCells, except that any end that is not visible is replaced by a new
    ''' SSAOffscreenRef marker. The marker is added to lclHiddenCells, its rectangle serves as that
    ''' end, and it receives the pen and the isRange flag. The curve runs from the start side to the
    ''' end side, where the pen's arrowhead is drawn.
    ''' </summary>
    Private Function ConnectHiddenCells(ByVal StartCell As iCell, ByVal EndCell As iCell, ByVal Pn As Pen, Optional ByVal isRange As Boolean = False) As GraphicsPath
        ConnectHiddenCells = New GraphicsPath
        Dim STLoc As Rectangle
        If StartCell.isVisible = True Then
            STLoc = StartCell.toRectangle
        Else
            Dim RC As SSAOffscreenRef = MakeOffscreenReference(StartCell, StartCell.Parent, Pn, isRange)
            lclHiddenCells.Add(RC)
            STLoc = RC.toRectangle
        End If
        Dim EDLoc As Rectangle
        If EndCell.isVisible = True Then
            EDLoc = EndCell.toRectangle
        Else
            Dim RC As SSAOffscreenRef = MakeOffscreenReference(EndCell, EndCell.Parent, Pn, isRange)
            lclHiddenCells.Add(RC)
            EDLoc = RC.toRectangle
        End If
        Dim EndPt As Point = BestConnectionPoint(STLoc, EDLoc)
        Dim StartPt As Point = BestConnectionPoint(EDLoc, STLoc)
        Dim curvePts(0 To 2) As Point
        curvePts(0) = EndPt
        Dim curvemiddle = New Point(EndPt.X + (StartPt.X - EndPt.X) * 0.5, EndPt.Y + (StartPt.Y - EndPt.Y) * 0.5)
        If EndPt.X = StartPt.X Then
            curvemiddle.X = curvemiddle.X - ((StartPt.Y - EndPt.Y) / 10)
        End If
        If EndPt.Y = StartPt.Y Then
            curvemiddle.Y = curvemiddle.Y - ((StartPt.X - EndPt.X) / 10)
        End If
        curvePts(1) = curvemiddle
        curvePts(2) = StartPt

        ConnectHiddenCells.AddCurve(curvePts)

    End Function
    ''' <summary>
    ''' Places a marker on grid P in proportion to the cell's row and column against P.Rows and
    ''' P.Columns. It is 30x10, or 70 wide for a range name. With P at Top 155, Height 440 and Rows
    ''' 100, a cell in row 50 gets Top 375. A Left beyond P.Right is pulled back to Right - 30. Tag
    ''' keeps the cell, and Row, Column and Parent serve later clicks.
    ''' </summary>
    Private Function MakeOffscreenReference(ByVal C As iCell, ByVal P As GBGrid2, ByVal Pn As Pen, ByVal isRange As Boolean) As SSAOffscreenRef
        MakeOffscreenReference = New SSAOffscreenRef
        With MakeOffscreenReference
            .Top = P.Top + (P.Height * (C.Row / P.Rows))
            .Left = P.Left + (P.Width * (C.Column / P.Columns))
            If .Left > P.Right Then .Left = P.Right - 30
            .Height = 10
            .Width = 30
            .Pen = Pn
            .Parent = P
            If TypeOf C Is SSARangeName Then
                .RangeName = CType(C, SSARangeName).XLRangeName.RangeName
                .Width = 70
            Else
                .RangeName = ""
            End If
            .isRange = isRange
            .Row = C.Row
            .Column = C.Column
            .Tag = C
        End With
    End Function
    ''' <summary>
    ''' Builds a three-point curve between any two objects CalculateConnectionRectangle accepts.
    ''' EndPt lies on StartCell facing EndCell, and StartPt the reverse. The path therefore starts
    ''' at StartCell and ends at EndCell, where the pen's custom end cap draws the arrowhead.
    ''' </summary>
    Private Function ConnectCells(ByVal StartCell As Object, ByVal EndCell As Object) As GraphicsPath
        ConnectCells = New GraphicsPath
        Dim EndPt As Point = BestConnectionPoint(StartCell, EndCell)
        Dim StartPt As Point = BestConnectionPoint(EndCell, StartCell)
        Dim curvePts(0 To 2) As Point
        curvePts(0) = EndPt
        ' The midpoint is bent when the ends line up. For ends (50,10) and (50,110), the middle
        ' (50,60) moves to (40,60), so aligned ends give a bowed line rather than a straight one.
        Dim curvemiddle = New Point(EndPt.X + (StartPt.X - EndPt.X) * 0.5, EndPt.Y + (StartPt.Y - EndPt.Y) * 0.5)
        If EndPt.X = StartPt.X Then
            curvemiddle.X = curvemiddle.X - ((StartPt.Y - EndPt.Y) / 10)
        End If
        If EndPt.Y = StartPt.Y Then
            curvemiddle.Y = curvemiddle.Y - ((StartPt.X - EndPt.X) / 10)
        End If
        curvePts(1) = curvemiddle
        curvePts(2) = StartPt

        ConnectCells.AddCurve(curvePts)
    End Function
    ''' <summary>
    ''' Picks where on ConnectObj's box a line toward ToObject attaches. When the boxes are apart,
    ''' it uses the middle of the facing side, 4 px inside; vertical separation is checked before
    ''' horizontal. Otherwise it uses BestCornerPoint, then nudges 5 px when the boxes share an
    ''' exact edge. For RC (40,0,40,20) beside r2 (0,0,40,20), no test passes and BestCornerPoint
    ''' gives (40,10). RC.Left = r2.Right then moves it to (45,10).
    ''' </summary>
    Private Function BestConnectionPoint(ByVal ConnectObj As Object, ByVal ToObject As Object) As Point
        Dim RC As Rectangle = CalculateConnectionRectangle(ConnectObj)
        Dim MiddleX As Integer = RC.Left + (RC.Width / 2)
        Dim MiddleY As Integer = RC.Top + (RC.Height / 2)
        Dim Pt As Point

        Dim r2 As Rectangle = CalculateConnectionRectangle(ToObject)
        If RC.Bottom < r2.Top Then
            Pt = New Point(MiddleX, RC.Bottom - 4)
        ElseIf RC.Top > r2.Bottom Then
            Pt = New Point(MiddleX, RC.Top + 4)
        ElseIf RC.Right < r2.Left Then
            Pt = New Point(RC.Right - 4, MiddleY)
        ElseIf RC.Left > r2.Right Then
            Pt = New Point(RC.Left + 4, MiddleY)
        Else
            Pt = BestCornerPoint(ConnectObj, ToObject)
        End If

        If RC.Left = r2.Right Then
            Pt = New Point(Pt.X + 5, Pt.Y)
        ElseIf RC.Right = r2.Left Then
            Pt = New Point(Pt.X - 5, Pt.Y)
        End If

        If RC.Top = r2.Bottom Then
            Pt = New Point(Pt.X, Pt.Y + 5)
        ElseIf RC.Bottom = r2.Top Then
            Pt = New Point(Pt.X, Pt.Y - 5)
        End If

        Return Pt
    End Function
    ''' <summary>
    ''' Compares the two box centres. It returns the corner of ConnectObject's box nearest the other
    ''' centre, the middle of a side when the centres share an X or a Y, or its own centre when they
    ''' coincide; each of the nine cases returns.
    ''' </summary>
    Private Function BestCornerPoint(ByVal ConnectObject As Object, ByVal ToObject As Object) As Point
        Dim RC As Rectangle = CalculateConnectionRectangle(ConnectObject)
        Dim R2 As Rectangle = CalculateConnectionRectangle(ToObject)
        Dim MyObjectCenter As New Point(RC.Left + (RC.Width / 2), RC.Top + (RC.Height / 2))
        Dim OtherObjectCenter As New Point(R2.Left + (R2.Width / 2), R2.Top + (R2.Height / 2))

        Select Case MyObjectCenter.X
            Case Is < OtherObjectCenter.X
                Select Case MyObjectCenter.Y
                    Case Is < OtherObjectCenter.Y
                        Return New Point(RC.Right, RC.Bottom)
                    Case Is = OtherObjectCenter.Y
                        Return New Point(RC.Right, MyObjectCenter.Y)
                    Case Is > OtherObjectCenter.Y
                        Return New Point(RC.Right, RC.Top)
                End Select
            Case Is = OtherObjectCenter.X
                Select Case MyObjectCenter.Y
                    Case Is < OtherObjectCenter.Y
                        Return New Point(MyObjectCenter.X, RC.Bottom)
                    Case Is = OtherObjectCenter.Y
                        Return MyObjectCenter
                    Case Is > OtherObjectCenter.Y
                        Return New Point(MyObjectCenter.X, RC.Top)
                End Select
            Case Is > OtherObjectCenter.X
                Select Case MyObjectCenter.Y
                    Case Is < OtherObjectCenter.Y
                        Return New Point(RC.Left, RC.Bottom)
                    Case Is = OtherObjectCenter.Y
                        Return New Point(RC.Left, MyObjectCenter.Y)
                    Case Is > OtherObjectCenter.Y
                        Return New Point(RC.Left, RC.Top)
                End Select
        End Select
    End Function
    ''' <summary>
    ''' Turns each accepted object into a box: a Rectangle as it is, a grid through its toRectangle,
    ''' and a visible cell through its parent grid. A hidden cell is squashed to a 1-pixel strip on
    ''' the grid edge it lies beyond. A cell at Left 900 in a grid whose Right is 700 becomes Left
    ''' 699, Width 1. Any other object gives an empty Rectangle.
    ''' </summary>
    Private Function CalculateConnectionRectangle(ByVal Obj As Object) As Rectangle
        If TypeOf Obj Is Rectangle Then
            Return CType(Obj, Rectangle)
        ElseIf TypeOf Obj Is GBGrid2 Then
            Dim C As GBGrid2 = CType(Obj, GBGrid2)
            Return C.toRectangle
        ElseIf TypeOf Obj Is iCell Then
            Dim C As iCell = CType(Obj, iCell)
            Dim P As GBGrid2 = C.Parent
            If C.isVisible Then
                Return P.GetRectangleForCell(C.Row, C.Column, False)
            Else
                Dim R As Rectangle = C.toRectangle
                Dim Left As Integer = R.Left
                Dim Top As Integer = R.Top
                Dim Width As Integer = R.Width
                Dim Height As Integer = R.Height

                If Left >= P.Right Then
                    Left = P.Right - 1
                    Width = 1
                ElseIf (Left + Width) <= P.Left Then
                    Left = P.Left
                    Width = 1
                End If
                If Top >= P.Bottom Then
                    Top = P.Bottom - 1
                    Height = 1
                ElseIf (Top + Height) <= P.Top Then
                    Top = P.Top
                    Height = 1
                End If
                Return New Rectangle(Left, Top, Width, Height)

            End If
        End If
    End Function
    ''' <summary>
    ''' True when rect overlaps the sheet's box on both axes, touching edges included; otherwise it
    ''' returns the default False.
    ''' </summary>
    Private Function isVisibleRectangle(ByVal Sh As SSASheet, ByVal rect As Rectangle) As Boolean
        If rect.Right >= Sh.Left And rect.Left <= Sh.Right Then
            If rect.Bottom >= Sh.Top And rect.Top <= Sh.Bottom Then
                Return True
            End If
        End If
    End Function
    ''' <summary>
    ''' Dependents use blues and precedents oranges, getting lighter with depth. Level 1 is dark and
    ''' 2 px wide, level 2 is the plain colour at 1 px, and level 3 or deeper is the lightest at 1
    ''' px. Every pen gets a fresh arrowhead from MakeCustomEndCap.
    ''' </summary>
    Private Function SetPen(ByVal isDependent As Boolean, ByVal Level As Integer) As Pen
        Dim P As Pen = Nothing
        lclCustomEndCap = MakeCustomEndCap()
        If isDependent = True Then
            Select Case Level
                Case 1
                    P = New Pen(Brushes.DarkBlue)
                    P.DashStyle = Drawing2D.DashStyle.Solid
                    P.Width = 2
                    P.CustomEndCap = lclCustomEndCap
                Case 2
                    P = New Pen(Brushes.Blue)
                    P.DashStyle = Drawing2D.DashStyle.Solid
                    P.Width = 1
                    P.CustomEndCap = lclCustomEndCap
                Case Else
                    P = New Pen(Brushes.LightBlue)
                    P.DashStyle = Drawing2D.DashStyle.Solid
                    P.Width = 1
                    P.CustomEndCap = lclCustomEndCap
            End Select
        Else
            Select Case Level
                Case 1
                    P = New Pen(Brushes.DarkOrange)
                    P.DashStyle = Drawing2D.DashStyle.Solid
                    P.Width = 2
                    P.CustomEndCap = lclCustomEndCap

                Case 2
                    P = New Pen(Brushes.Orange)
                    P.DashStyle = Drawing2D.DashStyle.Solid
                    P.Width = 1
                    P.CustomEndCap = lclCustomEndCap
                Case Else
                    P = New Pen(Brushes.LightSalmon)
                    P.DashStyle = Drawing2D.DashStyle.Solid
                    P.Width = 1
                    P.CustomEndCap = lclCustomEndCap
            End Select
        End If
        Return P
    End Function

    ''' <summary>
    ''' An open V arrowhead: two 3-unit strokes meeting at the tip (0,0), given as a stroke path
    ''' with no fill path. Cap coordinates scale with the pen width, further scaled by WidthScale
    ''' 0.85, so the 2 px level-1 pens get larger heads.
    ''' </summary>
    Private Function MakeCustomEndCap() As Drawing2D.CustomLineCap
        Dim CustomEndCap As Drawing2D.CustomLineCap
        Dim PointerPath As Drawing2D.GraphicsPath
        Dim ArrowSize As Integer = 3

        PointerPath = New Drawing2D.GraphicsPath()
        PointerPath.AddLine(New Point(-ArrowSize, -ArrowSize), New Point(0, 0))
        PointerPath.AddLine(New Point(0, 0), New Point(ArrowSize, -ArrowSize))

        CustomEndCap = New Drawing2D.CustomLineCap(Nothing, PointerPath)

        CustomEndCap.StrokeJoin = Drawing2D.LineJoin.Miter
        CustomEndCap.WidthScale = 0.85

        Return CustomEndCap
    End Function
#Region " Find Object Routines "
    ''' <summary>
    ''' Finds the workbook cell's sheet grid and asks that grid for the matching cell. Gives Nothing
    ''' for a Nothing cell or for a sheet that has no grid.
    ''' </summary>
    Private Function FindCell(ByVal C As XLCell) As iCell
        If C IsNot Nothing Then
            Dim SH As SSASheet = FindSheet(C.ParentSheet)
            If SH IsNot Nothing Then
                Return SH.FindCell(C)
            End If
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Named references go to the range-name grid first. Otherwise the sheet comes from the
    ''' reference's Sheet text, or from its parent object when that text is blank. The grid cell
    ''' returned is at the start address, or at the end address when StartAddr is False.
    ''' </summary>
    Private Function FindCell(ByVal CR As XLCellRef, Optional ByVal StartAddr As Boolean = True) As iCell
        If CR.RangeName <> "" Then
            Return FindRangeName(CR.RangeName)
        End If
        Dim SH As SSASheet = Nothing
        If CR.Sheet <> "" Then
            SH = FindSheet(CR.Sheet)
        Else
            SH = FindSheet(CR)
        End If
        If SH IsNot Nothing Then
            If StartAddr Then
                Return SH.Cell(CR.StartAddress.Row, CR.StartAddress.Column)
            Else
                Return SH.Cell(CR.EndAddress.Row, CR.EndAddress.Column)
            End If
        End If
        Return Nothing
    End Function
    Private Function FindRangeName(ByVal RN As XLRangeName) As iCell
        If RN IsNot Nothing Then
            Return lclRangeNameGrid.FindRangeName(RN.RangeName)
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Gives Nothing when the workbook has no range names, since the grid is then never created.
    ''' </summary>
    Private Function FindRangeName(ByVal R As String) As iCell
        If lclRangeNameGrid Is Nothing Then
            Return Nothing
        End If
        Return lclRangeNameGrid.FindRangeName(R)
    End Function
    ''' <summary>
    ''' Follows the reference's parent: a formula cell's sheet, or the sheet of a sheet-scoped range
    ''' name. Workbook-scoped names, whose ParentObject is the XLFile, and references with any other
    ''' parent or none give Nothing.
    ''' </summary>
    Private Function FindSheet(ByVal C As XLCellRef) As SSASheet
        If C.Parent IsNot Nothing AndAlso TypeOf C.Parent Is XLCell Then
            Return FindSheet(CType(C.Parent, XLCell).ParentSheet)
        ElseIf C.Parent IsNot Nothing AndAlso TypeOf C.Parent Is XLRangeName Then
            Dim RN As XLRangeName = C.Parent
            If TypeOf RN.ParentObject Is XLFile Then
                Return Nothing
            Else
                Dim S As XLSheet = RN.ParentObject
                Return FindSheet(S)
            End If
        End If
        Return Nothing
    End Function
    Private Function FindSheet(ByVal S As XLSheet) As SSASheet
        Return FindSheet(S.SheetName)
    End Function
    ''' <summary>
    ''' Linear search comparing each grid's TitleText to the name; the first match wins.
    ''' </summary>
    Private Function FindSheet(ByVal SheetName As String) As SSASheet
        For Each I As SSASheet In lclSheets
            If I.TitleText = SheetName Then Return I
        Next
        Return Nothing
    End Function
#End Region
#End Region


End Class
