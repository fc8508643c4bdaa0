''' <summary>
''' The shared entry points that the Office tools designer generates beside ThisAddIn: the
''' factory handed to the add-in, the add-in itself, and its designer ribbons.
''' </summary>
Friend NotInheritable Class Globals

    Private Sub New()
    End Sub

    Friend Shared Property Factory() As Microsoft.Office.Tools.Excel.ApplicationFactory

    Friend Shared Property ThisAddIn() As ThisAddIn

    Friend Shared ReadOnly Property Ribbons() As ThisRibbonCollection
        Get
            Return New ThisRibbonCollection(Factory.GetRibbonFactory())
        End Get
    End Property
End Class

Partial Friend NotInheritable Class ThisRibbonCollection
    Inherits Microsoft.Office.Tools.Ribbon.RibbonCollectionBase

    Friend Sub New(ByVal factory As Microsoft.Office.Tools.Ribbon.RibbonFactory)
        MyBase.New(factory)
    End Sub
End Class
