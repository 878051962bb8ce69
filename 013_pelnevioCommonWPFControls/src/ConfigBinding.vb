' Two-way binding whose source is a new ConfigProxy for the key. The path "[key]" routes reads and
' writes through the proxy's default indexer.
Imports System.Windows
Imports System.Windows.Data

Friend Class ConfigBinding : Inherits Binding

    Public Sub New(path As String, TargetObject As DependencyObject, DefaultValue As String, Serializer As ConfigProxy.SerializeToStringDelegate)
        MyBase.New(String.Format("[{0}]", path))

        Source = Conf.GetProxy(TargetObject, DefaultValue, path, Serializer)
        Me.Mode = BindingMode.TwoWay

    End Sub

End Class
