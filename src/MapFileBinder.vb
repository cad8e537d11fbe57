''' <summary>
''' Lets OpenMap build only the types that a saved map holds: the library's own, and the few
''' framework types that their fields use. Any other type in the file stops the read.
''' </summary>
Friend Class MapFileBinder
    Inherits System.Runtime.Serialization.SerializationBinder

    Private Shared ReadOnly FrameworkTypes As Type() = {GetType(ArrayList), GetType(Bitmap), GetType(Color), GetType(PointF)}

    Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
        Dim t As Type = GetType(MapFileBinder).Assembly.GetType(typeName)
        If t Is Nothing Then t = Array.Find(FrameworkTypes, Function(f) f.FullName = typeName)
        If t Is Nothing Then Throw New System.Runtime.Serialization.SerializationException("A map file can't hold the type " & typeName & ".")
        Return t
    End Function
End Class
