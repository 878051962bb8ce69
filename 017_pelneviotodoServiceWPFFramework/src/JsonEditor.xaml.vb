' Edits the JSON text of a bound IJsonEditable and saves it back only while the text parses. A new
' Value resets the cached text, which the JsonWrapper getter then loads lazily from
' Value.JsonSource. Each edit parses the text as a JObject and records any failure in
' JsonException. SaveCommand is enabled only while JsonException is Nothing, and it passes the
' current text to Value.SaveJson.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports GalaSoft.MvvmLight.CommandWpf
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class JsonEditor
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Sentinel meaning the cached text has not been read from Value yet.
    ''' </summary>
    Private Const NOTSET As String = "#NOTSET#"
    Private _JsonWrapper As String = NOTSET
    Private _LastJsonException As JsonReaderException

    Public Shared ReadOnly ValueProperty As DependencyProperty =
        DependencyProperty.Register(
            "Value", GetType(IJsonEditable), GetType(JsonEditor), New PropertyMetadata(AddressOf OnValuePropertyChanged))
    Public Property Value As IJsonEditable
        Get
            Return GetValue(ValueProperty)
        End Get
        Set(ByVal value As IJsonEditable)
            SetValue(ValueProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' A new Value discards the old text and error, and the notifications make bound views read
    ''' JsonWrapper again, which reloads from the new Value.
    ''' </summary>
    Private Shared Sub OnValuePropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim editor = TryCast(d, JsonEditor)
        If editor Is Nothing Then Return
        With editor
            ._LastJsonException = Nothing
            ._JsonWrapper = NOTSET

            .UpdateProperties()
        End With
    End Sub

    Private Sub UpdateProperties()
        RaisePropertyChanged("JsonWrapper")
        RaisePropertyChanged("JsonException")
    End Sub


    Public Property JsonWrapper As String
        Get
            If Value Is Nothing Then
                Return "{}"
            Else
                ' The source text is read once per Value and kept until the setter or a Value
                ' change replaces it.
                If _JsonWrapper = NOTSET Then _JsonWrapper = Value.JsonSource
                Return _JsonWrapper
            End If
        End Get
        Set(value As String)
            ' Identical text is ignored, so setting it again raises no notifications.
            If value = _JsonWrapper Then Return

            _JsonWrapper = value
            _LastJsonException = Nothing

            Try
                Dim j = JsonConvert.DeserializeObject(Of JObject)(_JsonWrapper)
                ' A parse that returns Nothing instead of throwing still counts as an error here,
                ' so it also blocks saving.
                If j Is Nothing Then Throw New ArgumentNullException("JObject")

            Catch ex As JsonReaderException
                JsonException = ex
            Catch ex As Exception
                ' Other failures are wrapped as a JsonReaderException, so JsonException alone
                ' reports every parse failure.
                JsonException = New JsonReaderException("Other Exception", ex)
            End Try


            UpdateProperties()
        End Set
    End Property

    Public Property JsonException As JsonReaderException
        Get
            Return _LastJsonException
        End Get
        Set(value As JsonReaderException)
            _LastJsonException = value
            RaisePropertyChanged("JsonException")
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Sub RaisePropertyChanged(PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub

    Private _SaveCommand As ICommand = New RelayCommand(AddressOf SaveExecute, AddressOf SaveCanExecute, False)
    Public ReadOnly Property SaveCommand As ICommand
        Get
            Return _SaveCommand
        End Get
    End Property

    Private Sub SaveExecute()
        If Value Is Nothing Then Return
        Value.SaveJson(JsonWrapper)
    End Sub

    Private Function SaveCanExecute() As Boolean
        Return JsonException Is Nothing
    End Function

End Class
