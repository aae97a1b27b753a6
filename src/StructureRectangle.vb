''' <summary>
''' A touch area of a screen: its rectangle, its MainRectangleName name, and for a search result
''' the result slot 0 to 3 it shows.
''' </summary>
Friend Structure StructureRectangle
    Friend Rectangle As Rectangle
    Friend Name As String
    Friend NumberOnscreen As Integer

    Friend ReadOnly Property RectangleF() As RectangleF
        Get
            Return Rectangle
        End Get
    End Property
End Structure
