' Keeps a change log inside an Excel workbook on very hidden worksheets named SSALog, SSALog_2,
' SSALog_3 and so on. Each sheet holds up to 50 four-column blocks (date, type, value, user) that
' start at columns 1, 6, ..., 246. Each block has a header in row 1 and entries in rows 2 to
' 65000. WriteLogEntry gets its slot from GetFirstBlankEntry, which creates sheets and block
' headers as needed. GetLog and DecodeLogSheet walk entries from SSALog row 2, column 1 through
' GetNextLogEntry until a blank date cell. Cell D1 of SSALog also stores an override setting.
Imports Microsoft.Office.Interop.Excel
Imports XLImport

Public Class LogFns


    ''' <summary>
    ''' Chooses both the header labels and which XLChangeLogItem fields new entries are written
    ''' from; GetLogItem detects the form per entry, so a sheet may hold both.
    ''' </summary>
    Private Shared OBFUSCATE As Boolean = False


    ''' <summary>
    ''' Writes the item's four values across the first blank slot and reselects the sheet that was
    ''' active on entry on every path. This includes the error path taken when no slot is found and
    ''' R is Nothing.
    ''' </summary>
    Public Shared Sub WriteLogEntry(ByVal W As Workbook, ByVal LE As XLChangeLogItem)


        ' If enabled writes a log entry to the log
        If W Is Nothing Then Exit Sub
        Dim S As Worksheet
        S = W.ActiveSheet
        Try
            Dim R As Range
            R = GetFirstBlankEntry(W)

            If OBFUSCATE Then
                R.Value = LE.ObDate
                R.Offset(0, 1).Value = LE.ObType
                R.Offset(0, 2).Value = LE.ObValue
                R.Offset(0, 3).Value = LE.ObUser
            Else
                R.Value = LE.LogDate
                R.Offset(0, 1).Value = LE.TypeString
                R.Offset(0, 2).Value = LE.LogValue
                R.Offset(0, 3).Value = LE.LogUser
                S.Select()
            End If

            S.Select()
        Catch ex As Exception
            S.Select()
        End Try

    End Sub


    ''' <summary>
    ''' A missing SSALog or any error gives Nothing rather than a partial log. The walk stops at the
    ''' first blank date cell, or when the next numbered sheet doesn't exist.
    ''' </summary>
    Public Shared Function GetLog(ByVal W As Workbook) As XLChangeLog
        ' Returns the log from the SSALog sheet.
        Try


            Dim OL As New XLChangeLog
            Dim S As Worksheet
            S = GetSheet(W, "SSALog")
            If S Is Nothing Then Return Nothing
            Dim R As Range
            R = S.Cells(2, 1)
            While Not R Is Nothing AndAlso Not isBlankCell(R)
                OL.Add(GetLogItem(R))
                R = GetNextLogEntry(R)
            End While
            Return OL
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' A numeric value in the type column means the Ob fields are filled, with the type read
    ''' through CInt; anything else fills the text Log fields. The date cell must convert with
    ''' CDate, and if any conversion throws, the partly filled item is still returned.
    ''' </summary>
    Public Shared Function GetLogItem(ByVal R As Range) As XLChangeLogItem
        Dim LI As New XLChangeLogItem
        Try

            Dim V As Object = R.Offset(0, 1).Value

            If IsNumeric(V) Then
                LI.ObDate = CDate(R.Value)
                LI.ObType = CInt(R.Offset(0, 1).Value)
                LI.ObValue = R.Offset(0, 2).Value
                LI.ObUser = R.Offset(0, 3).Value
            Else

                LI.LogDate = CDate(R.Value)
                LI.TypeString = R.Offset(0, 1).Value
                LI.LogValue = R.Offset(0, 2).Value
                LI.LogUser = R.Offset(0, 3).Value
            End If
            Return LI
        Catch ex As Exception
            Return LI
        End Try

    End Function

    Public Shared Function GetNextLogEntry(ByVal R As Range) As Range
        Try


            ' Steps down one from start position in the current log sheet, if on off screen sets, chooses new column.
            Dim NR As Range
            NR = R.Offset(1, 0)
            ' For example, after row 65000 of column 1 the next entry is row 2 of column 6. After
            ' the last block, at column 246, the walk moves to row 2, column 1 of the next
            ' numbered sheet.
            If NR.Row > 65000 Then
                If NR.Column + 5 > 250 Then
                    ' Start new sheet
                    Dim NS As Worksheet
                    Dim WB As Workbook

                    WB = R.Worksheet.Parent
                    NS = GetSheet(WB, GetNextSheetName(R.Worksheet.Name))
                    ' A missing next sheet yields Nothing, which ends the loops in GetLog and
                    ' DecodeLogSheet.
                    If NS Is Nothing Then Return Nothing
                    Return NS.Cells(2, 1)
                Else
                    NR = R.Worksheet.Cells(2, R.Column + 5)
                End If
            End If
            Return NR
        Catch
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Mirrors GetNextLogEntry: it moves up one row, or from row 2 to row 65000 of the block five
    ''' columns left. From row 2, column 1 it moves to cell (65000, 246) of the previous numbered
    ''' sheet, so the first slot of SSALog_3 steps back to SSALog_2 and that of SSALog_2 to SSALog.
    ''' Returns Nothing at the start of SSALog, for names without a numeric suffix, and on any
    ''' error.
    ''' </summary>
    Public Shared Function GetPreviousLogEntry(ByVal R As Range) As Range
        Try


            Dim NR As Range

            ' leftmost column, top row.
            If R.Row <= 2 Then
                If R.Column <= 1 Then
                    If R.Worksheet.Name = "SSALog" Then
                        Return Nothing
                    Else
                        Dim x As Integer
                        x = R.Worksheet.Name.LastIndexOf("_")

                        If x > -1 Then
                            Dim Ss As String
                            Ss = R.Worksheet.Name.Substring(x + 1)
                            If IsNumeric(Ss) Then
                                ' The sheet before _2 is the first one, which has no suffix.
                                Dim ModName As String = R.Worksheet.Name.Substring(0, x) & If(CInt(Ss) - 1 = 1, "", "_" & CInt(Ss) - 1)
                                Dim P As Workbook
                                P = R.Worksheet.Parent
                                NR = P.Worksheets(ModName).cells(65000, 246)
                            Else
                                Return Nothing
                            End If
                        Else
                            Return Nothing
                        End If
                    End If
                Else
                    NR = R.Worksheet.Cells(65000, R.Column - 5)
                End If
            Else

                NR = R.Offset(-1, 0)
            End If
            Return NR
        Catch
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Steps across row 1 in strides of five to the first blank header, backs up one block, then
    ''' scans that block down from row 2 to its first blank date. It relies on A1 holding a header,
    ''' as GetLastLogSheet provides when it creates SSALog.
    ''' </summary>
    Public Shared Function GetFirstBlankEntry(ByVal W As Workbook) As Range
        Dim S As Worksheet
        ' returns the new entry position after the last row of the last log sheet
        S = GetLastLogSheet(W)
        If Not S Is Nothing Then
            Dim R As Range

            R = S.Cells(1, 1)
            While Not ((R.Column > 250) Or isBlankCell(R))
                R = S.Cells(1, R.Column + 5)
            End While
            ' For example, with headers at columns 1, 6 and 11 and column 16 blank, the scan runs
            ' down column 11; with all 50 headers filled the loop stops at 251, so column 246 is
            ' used.
            R = S.Cells(2, R.Column - 5)
            While Not ((R.Row > 65000) Or isBlankCell(R))
                R = S.Cells(R.Row + 1, R.Column)
            End While
            ' A full block goes on in a new block to its right, or after the block at column 246
            ' on a new log sheet.
            If R.Row > 65000 Then
                If R.Column + 5 > 250 Then
                    S = CreateNewLogSheet(S)
                    R = CreateNewLogColumn(S, 1)
                Else
                    R = CreateNewLogColumn(S, R.Column + 5)
                End If
            End If
            Return R

        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Visits SSALog, SSALog_2 and onward until a name is missing. Errors are swallowed, so a
    ''' failure partway leaves the earlier sheets already changed.
    ''' </summary>
    Public Shared Sub ShowHideLogSheets(ByRef W As Workbook, ByVal Devmode As Boolean)
        ' Show or hide sheets
        Try
            Dim S As Worksheet

            S = GetSheet(W, "SSALog")
            While Not S Is Nothing
                If Devmode Then
                    S.Visible = XlSheetVisibility.xlSheetVisible
                Else
                    S.Visible = XlSheetVisibility.xlSheetVeryHidden
                End If
                S = GetNextLogSheet(S)

            End While
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Walks the same path as GetLog and writes each entry back in place from the item's Log
    ''' properties, leaving the row 1 headers as they are.
    ''' </summary>
    Public Shared Sub DecodeLogSheet(ByVal W As Workbook)
        ' Will write out a copy of the log for the obfuscated entries

        ' Get the log sheet

        Dim S As Worksheet
        S = GetSheet(W, "SSALog")
        If Not S Is Nothing Then

            Dim R As Range
            R = S.Cells(2, 1)
            While Not R Is Nothing AndAlso Not isBlankCell(R)
                Dim LI As XLChangeLogItem = GetLogItem(R)

                R.Value = LI.LogDate
                R.Offset(0, 1).Value = LI.TypeString
                R.Offset(0, 2).Value = LI.LogValue
                R.Offset(0, 3).Value = LI.LogUser
                R = GetNextLogEntry(R)

            End While

        End If

    End Sub

    Private Shared Function isObfuscated(ByVal WS As Workbook) As Boolean

        Dim S As Worksheet

        S = GetSheet(WS, "SSALog")
        If S Is Nothing Then Return False

        Dim V As String = S.Cells(1, 1).value

        Return (V = "D")

    End Function

    ''' <summary>
    ''' Returns Nothing when the next numbered name is absent, which ends the loop in
    ''' ShowHideLogSheets.
    ''' </summary>
    Private Shared Function GetNextLogSheet(ByVal WS As Worksheet) As Worksheet

        If WS Is Nothing Then Return Nothing
        Dim SName As String = GetNextSheetName(WS.Name)
        Dim NS As Worksheet
        Dim WB As Workbook

        WB = WS.Parent
        NS = GetSheet(WB, SName)
        Return NS


    End Function


    ''' <summary>
    ''' When SSALog is missing, it is created after the last worksheet with a header block at column
    ''' 1. Otherwise names are followed upward and the last one that exists is returned, so a gap in
    ''' the numbering hides any later sheets.
    ''' </summary>
    Private Shared Function GetLastLogSheet(ByVal WB As Workbook) As Worksheet
        ' Returns the last used log sheet
        Dim T As String = "SSALog"

        Dim S As Worksheet
        S = GetSheet(WB, T)
        If S Is Nothing Then
            ' Create first log sheet
            S = CreateNewLogSheet(WB.Worksheets(WB.Worksheets.Count))
            ' CreateNewLogSheet derives its name from the last worksheet's name, so it is renamed
            ' here.
            S.Name = T
            CreateNewLogColumn(S, 1)
            Return S


        Else
            ' Find last log sheet
            Dim LastName As String = T

            While Not S Is Nothing
                LastName = T
                T = GetNextSheetName(T)
                S = GetSheet(WB, T)
            End While
            Return WB.Worksheets(LastName)
        End If
    End Function

    ''' <summary>
    ''' Adding a worksheet makes it the active one, so the previously active sheet is reselected.
    ''' The new sheet is very hidden and takes the next numbered name after AfterSheet. Returns
    ''' Nothing if adding or naming fails, for example when the name is already taken.
    ''' </summary>
    Private Shared Function CreateNewLogSheet(ByVal AfterSheet As Worksheet) As Worksheet
        ' Creates a new log sheet after the specified worksheet.  Returns the sheet as a defined worksheet.

        Dim S As Worksheet = Nothing

        Try
            Dim NS As Worksheet
            Dim WB As Workbook
            WB = AfterSheet.Parent
            S = WB.ActiveSheet
            NS = WB.Worksheets.Add(After:=AfterSheet)
            NS.Name = GetNextSheetName(AfterSheet.Name)
            NS.Visible = XlSheetVisibility.xlSheetVeryHidden
            S.Select()
            Return NS
        Catch ex As Exception
            If Not S Is Nothing Then S.Select()
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Looking up a missing name throws, and this turns that into Nothing; callers use Nothing to
    ''' stop walks and to decide whether to create SSALog.
    ''' </summary>
    Private Shared Function GetSheet(ByVal W As Workbook, ByVal SheetName As String) As Worksheet
        Dim S As Worksheet = Nothing
        Try
            S = W.Worksheets(SheetName)


        Catch ex As Exception
            S = Nothing
        End Try

        Return S
    End Function

    ''' <summary>
    ''' Returns the row 2 cell under the date header, which is the first slot of the new block.
    ''' </summary>
    Private Shared Function CreateNewLogColumn(ByVal WS As Worksheet, ByVal NewStartCol As Integer) As Range
        ' Create header row in new sheet at starting column (1..250)
        If WS Is Nothing Then Return Nothing
        Dim R As Range
        R = WS.Cells(1, NewStartCol)

        If OBFUSCATE Then
            R.Value = "D"
            R.Offset(0, 1).Value = "T"
            R.Offset(0, 2).Value = "V"
            R.Offset(0, 3).Value = "U"

        Else
            R.Value = "Date"
            R.Offset(0, 1).Value = "Type"
            R.Offset(0, 2).Value = "Value"
            R.Offset(0, 3).Value = "User"
        End If
        R.ColumnWidth = 10
        R.Offset(0, 1).ColumnWidth = 10
        R.Offset(0, 2).ColumnWidth = 10
        R.Offset(0, 3).ColumnWidth = 10

        Return R.Offset(1, 0)

    End Function

    ''' <summary>
    ''' For example, SSALog gives SSALog_2 and SSALog_2 gives SSALog_3, while a name whose part
    ''' after the last underscore isn't numeric, such as Log_A, gets _2 appended.
    ''' </summary>
    Private Shared Function GetNextSheetName(ByVal Sheetname As String) As String
        Dim x As Integer
        x = Sheetname.LastIndexOf("_")
        If x = -1 Then
            ' no '_nnn' so first log sheet
            Return Sheetname & "_2"
        End If
        Dim Ss As String
        Ss = Sheetname.Substring(x + 1)
        If IsNumeric(Ss) Then
            Return Sheetname.Substring(0, x) & "_" & CInt(Ss) + 1
        Else
            Return Sheetname & "_2"
        End If
    End Function

    ''' <summary>
    ''' A Nothing range counts as not blank, so the walking loops test for Nothing separately.
    ''' </summary>
    Private Shared Function isBlankCell(ByVal R As Range) As Boolean
        If Not R Is Nothing Then
            If R.Value Is Nothing Then
                Return True
            Else
                If R.Value.ToString = "" Then Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' D1 holds the first block's fourth header, User or U, until SetOverrideSetting overwrites it;
    ''' a header value or a missing SSALog means Default. GetFirstBlankEntry reads only row 1 at
    ''' columns 1, 6 and onward, so the stored setting doesn't affect it.
    ''' </summary>
    Public Shared Function GetOverrideSetting(ByVal W As Workbook) As String
        Dim S As Worksheet
        S = GetSheet(W, "SSALog")
        If S Is Nothing Then Return "Default"
        Dim R As Range
        R = S.Cells(1, 4)
        Dim V = R.Value
        If V = "User" OrElse V = "U" Then Return "Default"
        Return R.Value

    End Function

    ''' <summary>
    ''' Creates SSALog with its header block when missing, then stores the setting in D1 in place of
    ''' the User header. Errors are swallowed.
    ''' </summary>
    Public Shared Sub SetOverrideSetting(ByVal W As Workbook, ByVal OS As String)
        Try


            Dim S As Worksheet
            S = GetSheet(W, "SSALog")
            If S Is Nothing Then
                S = CreateNewLogSheet(W.Sheets(W.Sheets.Count))
                S.Name = "SSALog"
                CreateNewLogColumn(S, 1)
            End If
            S.Cells(1, 4).value = OS
        Catch ex As Exception

        End Try

    End Sub


End Class
