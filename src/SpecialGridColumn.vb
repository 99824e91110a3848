''' <summary>
''' A ColumnDefinition subclass that adds no members; it works as a plain column.
''' </summary>
Public Class SpecialGridColumn
    Inherits ColumnDefinition
End Class
