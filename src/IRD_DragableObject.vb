''' <summary>
''' Lets drag-and-drop code ask whether a dragged item is a format and get the object it carries.
''' </summary>
Public Interface IRD_DragableObject

    ReadOnly Property isFormat() As Boolean
    ReadOnly Property GetObject() As Object
End Interface
