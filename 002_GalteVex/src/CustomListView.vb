''' <summary>
''' A ListView subclass that adds no members of its own.
''' </summary>
Public Class CustomListView
    Inherits ListView

End Class
