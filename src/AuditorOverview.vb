''' <summary>
''' Window of the overview: FileCtrl fills it and shows one workbook, or one compared with another.
''' </summary>
Public Class AuditorOverview
    ''' <summary>
    ''' The window caption.
    ''' </summary>
    Public Property DisplayName() As String
        Get
            Return Text
        End Get
        Set(ByVal value As String)
            Text = value
        End Set
    End Property
    Public Property DependentsLevels() As Integer
        Get
            Return FileCtrl.DependentsLevels
        End Get
        Set(ByVal value As Integer)
            FileCtrl.DependentsLevels = value
        End Set
    End Property
    Public Property PrecedentsLevels() As Integer
        Get
            Return FileCtrl.PrecedentsLevels
        End Get
        Set(ByVal value As Integer)
            FileCtrl.PrecedentsLevels = value
        End Set
    End Property
    Public Property ErrorFile() As String
        Get
            Return FileCtrl.ErrorFile
        End Get
        Set(ByVal value As String)
            FileCtrl.ErrorFile = value
        End Set
    End Property
End Class
