Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Reads formulas as the file holds them (R1C1): gives their A1 form and their references.
''' </summary>
Public Class FormulaTranslator
    Private Const RPart As String = "R(?:\[-?\d+\]|\d+)?"
    Private Const CPart As String = "C(?:\[-?\d+\]|\d+)?"

    ''' <summary>
    ''' One token at the position: a string literal; an optional sheet or file prefix ('quoted'! or
    ''' Sheet1! or [Book.xml]Sheet1!) followed by an R1C1 reference or a name or function; a number.
    ''' </summary>
    Private Shared ReadOnly Token As New Regex(
        "\G(?:(?<str>""(?:[^""]|"""")*"")" &
        "|(?:'(?<q>(?:[^']|'')+)'!|(?<u>(?:\[[^\]]+\])?[^\W\d][\w.]*)!)?" &
        "(?:(?=[RC])(?<r1>" & RPart & ")?(?<c1>" & CPart & ")?(?::(?=[RC])(?<r2>" & RPart & ")?(?<c2>" & CPart & ")?)?(?![\w.(\[!])" &
        "|(?<id>[^\W\d][\w.]*)(?<fn>\()?)" &
        "|(?<num>\d+(?:\.\d+)?(?:E[+-]?\d+)?))")

    ''' <summary>A log value: Sheet!$A$1, 'My Sheet'!$A$1:$B$2, Sheet1!$3:$5, Sheet1!$B:$D (first area).</summary>
    Private Shared ReadOnly A1Ref As New Regex(
        "^(?:'(?<q>(?:[^']|'')+)'|(?<u>[^'!,]+))!\$?(?<c1>[A-Z]+)?\$?(?<r1>\d+)?(?::\$?(?<c2>[A-Z]+)?\$?(?<r2>\d+)?)?")

    ''' <summary>
    ''' Gives the A1 form of Item's formula, taken at (Row, Column), and adds its references to Refs
    ''' (names as candidates: every identifier that is not a function). Sets hasConstant and
    ''' hasError from the formula's text.
    ''' </summary>
    Friend Function Translate(ByVal Item As XLAuditItem, ByVal Row As Integer, ByVal Col As Integer, ByVal Refs As ArrayList) As String
        Dim F As String = Item.Formula
        Dim SB As New StringBuilder
        Dim P As Integer = 0
        If F.Contains("#REF!") Then Item.hasError = True
        While P < F.Length
            Dim M As Match = Token.Match(F, P)
            If Not M.Success OrElse M.Length = 0 Then
                SB.Append(F(P))
                P += 1
                Continue While
            End If
            P += M.Length
            Dim Text As String = M.Value
            If M.Groups("num").Success Then
                Item.hasConstant = True
            ElseIf (M.Groups("id").Success AndAlso Not M.Groups("fn").Success) OrElse M.Groups("r1").Success OrElse M.Groups("c1").Success Then
                Dim R As New XLCellRef
                Dim Prefix As String = ""
                If M.Groups("q").Success Then
                    Prefix = "'" & M.Groups("q").Value & "'!"
                    SetSheet(R, M.Groups("q").Value.Replace("''", "'"))
                ElseIf M.Groups("u").Success Then
                    Prefix = M.Groups("u").Value & "!"
                    SetSheet(R, M.Groups("u").Value)
                End If
                If M.Groups("id").Success Then
                    If R.File = "" Then R.RangeName = M.Groups("id").Value
                    Text = Prefix & M.Groups("id").Value
                Else
                    Text = Prefix & RefA1(M, R, Row, Col)
                End If
                R.AddressStringA1 = Text
                Refs.Add(R)
            End If
            SB.Append(Text)
        End While
        Return SB.ToString()
    End Function

    ''' <summary>"[Book.xml]Sheet1" or "/dir/[Book.xml]Sheet1" gives File and Sheet; else Sheet only.</summary>
    Private Shared Sub SetSheet(ByVal R As XLCellRef, ByVal S As String)
        Dim I As Integer = S.IndexOf("["c)
        Dim J As Integer = S.IndexOf("]"c)
        If I >= 0 AndAlso J > I Then
            R.File = S.Substring(0, I) & S.Substring(I + 1, J - I - 1)
            S = S.Substring(J + 1)
        End If
        R.Sheet = S
    End Sub

    ''' <summary>Fills R's addresses and flags from the R1C1 groups and returns the A1 text.</summary>
    Private Shared Function RefA1(ByVal M As Match, ByVal R As XLCellRef, ByVal Row As Integer, ByVal Col As Integer) As String
        Dim R1 = M.Groups("r1"), C1 = M.Groups("c1"), R2 = M.Groups("r2"), C2 = M.Groups("c2")
        Dim A1, A2 As String
        Dim Row1, Col1, Row2, Col2 As Integer
        A1 = Part(C1, Col, Col1, True) & Part(R1, Row, Row1, False)
        R.isWholeRow = Not C1.Success
        R.isWholeColumn = Not R1.Success
        R.StartAddress = New XLAddress(Row1, Col1)
        If R2.Success OrElse C2.Success Then
            A2 = Part(C2, Col, Col2, True) & Part(R2, Row, Row2, False)
            R.EndAddress = New XLAddress(Row2, Col2)
            Return A1 & ":" & A2
        End If
        If R.isWholeRow OrElse R.isWholeColumn Then Return A1 & ":" & A1
        Return A1
    End Function

    ''' <summary>One R or C part ("R", "R5", "R[-1]") at base Pos: its number in N, its A1 text.</summary>
    Private Shared Function Part(ByVal G As Group, ByVal Pos As Integer, ByRef N As Integer, ByVal isCol As Boolean) As String
        If Not G.Success Then Return ""
        Dim T As String = G.Value.Substring(1)
        Dim Abs As Boolean = T <> "" AndAlso T(0) <> "["c
        N = If(Abs, CInt(T), Pos + CInt(Val(T.Trim("["c, "]"c))))
        Return If(Abs, "$", "") & If(isCol, CommonFns.sharedCvtNumtoCol(N), CStr(N))
    End Function

    ''' <summary>The first area of an A1 reference with its sheet, or Nothing.</summary>
    Friend Function ParseA1(ByVal Text As String) As XLCellRef
        Dim M As Match = A1Ref.Match(Text & "")
        If Not M.Success OrElse Not (M.Groups("c1").Success OrElse M.Groups("r1").Success) Then Return Nothing
        Dim R As New XLCellRef With {.Sheet = If(M.Groups("q").Success, M.Groups("q").Value.Replace("''", "'"), M.Groups("u").Value),
            .isWholeRow = Not M.Groups("c1").Success, .isWholeColumn = Not M.Groups("r1").Success, .AddressStringA1 = M.Value,
            .StartAddress = New XLAddress(Val(M.Groups("r1").Value), ColNum(M.Groups("c1").Value))}
        If M.Groups("r2").Success OrElse M.Groups("c2").Success Then R.EndAddress = New XLAddress(Val(M.Groups("r2").Value), ColNum(M.Groups("c2").Value))
        Return R
    End Function

    Private Shared Function ColNum(ByVal Letters As String) As Integer
        Dim N As Integer = 0
        For Each Ch As Char In Letters
            N = N * 26 + AscW(Ch) - 64
        Next
        Return N
    End Function
End Class
