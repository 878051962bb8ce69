Namespace ServiceModel
Partial Public MustInherit Class ServiceModelBase

    ''' <summary>
    ''' XML export of this node. By default a node has no element of its own and hands on its
    ''' children's elements in order; fields, sub-objects and the service object override this.
    ''' </summary>
    Public Overridable Function GetXelements(options As XMLExportOptions) As IEnumerable(Of XElement)
        Return Children.SelectMany(Function(c) DirectCast(c, ServiceModelBase).GetXelements(options))
    End Function

End Class
End Namespace
