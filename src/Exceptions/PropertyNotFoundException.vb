' An exception whose message names the missing property as "Class.Property", for example "Property
' not found exception: Pump.Width".
Namespace Exceptions
    Public Class PropertyNotFoundException
        Inherits Exception
        Public Sub New(className As String, propertyName As String)
            MyBase.New(String.Format("Property not found exception: {0}.{1}", className, propertyName))
        End Sub
    End Class
End Namespace
