''' <summary>
''' Plain holder for one device property's type, name and value.
''' </summary>
Public Class DeviceProperty
    Public Property PropertyType As String
    Public Property PropertyName As String
    Public Property PropertyValue As String
End Class
