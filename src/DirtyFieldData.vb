''' <summary>
''' One source value on its way to a text cleaner, under the name of the field it is meant for.
''' Callers assign strings, numbers and enum values; they arrive here as text.
''' </summary>
Public Class DirtyFieldData
    Public Property DataType As ConvertedDataType
    Public Property FieldName As String
    Public Property SingleValue As String = String.Empty
End Class
