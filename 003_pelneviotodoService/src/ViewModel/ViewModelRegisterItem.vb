' Describes how a view model type is registered: its target type, its cache policy and an optional
' key extractor.
Imports pelnevio.Common.Structures

Namespace ViewModel

Public Class ViewModelRegisterItem
    Public TargetType As Type

    Public CacheStratregy As FactoryCacheBase.PurgePolicies
    Public KeyExtractor As KeyExtractorDelegate

    Function GetKey(model As Object) As String
        ' Without an extractor, each call yields a fresh GUID string as the key.
        If KeyExtractor Is Nothing Then Return Guid.NewGuid.ToString
        Return KeyExtractor.Invoke(model)
    End Function

    Delegate Function KeyExtractorDelegate(model As Object) As String
End Class

End Namespace
