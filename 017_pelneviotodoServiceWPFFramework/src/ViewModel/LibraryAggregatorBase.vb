' Reads one named value from each library row for an aggregate converter and falls back to fixed
' defaults. A per-item default is used when reading fails, and a total default is what the base
' class receives through DefaultValue. The one-type variant uses the same default for both.
Imports pelnevio.Common.Logging
Imports pelnevio.Common.WPFControls

Namespace ViewModel
    Public MustInherit Class LibraryAggregatorBase(Of TIn, TOut)
        Inherits AggregateConverterBase(Of TOut, TIn, LibraryRowWrapper)

        Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)

        Private ReadOnly _DefaultValue As TIn
        Private ReadOnly _DefaultTotal As TOut

        Public Sub New(defaultSingleValue As TIn, defaultTotalValue As TOut)
            _DefaultValue = defaultSingleValue
            _DefaultTotal = defaultTotalValue
        End Sub

        Protected Overrides Function Projector(item As LibraryRowWrapper, parameter As String) As TIn
            Try
                ' Any exception while looking up or reading the value is logged as a warning and
                ' yields the per-item default. A missing entry instead falls through to End
                ' Function and yields Nothing for TIn.
                Dim p = item.Value(parameter)
                If p IsNot Nothing Then
                    Return p.Value
                End If
            Catch ex As Exception
                ' The exception is passed to the log together with this message.
                log.Warn(ex, "Error in Aggregator", Nothing)
                Return _DefaultValue
            End Try
        End Function

        Protected Overrides ReadOnly Property DefaultValue As TOut
            Get
                Return _DefaultTotal
            End Get
        End Property
    End Class

    Public MustInherit Class LibraryAggregatorBase(Of T)
        Inherits LibraryAggregatorBase(Of T, T)

        Public Sub New(defaultValue As T)
            MyBase.New(defaultValue, defaultValue)
        End Sub

    End Class
End Namespace
