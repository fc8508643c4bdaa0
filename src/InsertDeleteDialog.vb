''' <summary>
''' A modal dialog that asks how an insert or delete should shift cells. The caller sets InsertEvent
''' before showing it to relabel the title, heading and first two choices. After OK or Cancel sets
''' DialogResult and closes the form, the caller reads Result for the checked option.
''' </summary>
Public Class InsertDeleteDialog
    Public Enum ResultType
        LeftRight
        UpDown
        WholeRow
        WholeColumn
    End Enum

    ''' <summary>
    ''' Only the setter writes the captions, so this default alone does not relabel the controls.
    ''' </summary>
    Private lclInsert As Boolean = True
    Public Property InsertEvent() As Boolean
        Get
            Return lclInsert
        End Get
        Set(ByVal value As Boolean)
            lclInsert = value
            If lclInsert = True Then
                Me.Text = "Insert"
                Me.Label1.Text = "Insert"
                Me.RadioButton1.Text = "Shift cells &right"
                Me.RadioButton2.Text = "Shift cells &down"
            Else
                Me.Text = "Delete"
                Me.Label1.Text = "Delete"
                Me.RadioButton1.Text = "Shift cells &left"
                Me.RadioButton2.Text = "Shift cells &up"
            End If
        End Set
    End Property

    Public ReadOnly Property Result() As ResultType
        Get
            If Me.RadioButton1.Checked Then
                Return ResultType.LeftRight
            End If
            If Me.RadioButton2.Checked Then
                Return ResultType.UpDown
            End If
            If Me.RadioButton3.Checked Then
                Return ResultType.WholeRow
            End If
            ' This is the fallback when none of the first three buttons is checked, so even no
            ' selection reports WholeColumn.
            Return ResultType.WholeColumn
        End Get
    End Property

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

End Class
