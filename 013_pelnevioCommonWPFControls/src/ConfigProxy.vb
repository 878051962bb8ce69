' Holds one live configuration value for a bound element and exposes it to WPF through a default
' indexer. The value is read from the disk configuration lazily: on the first indexer read, or
' once the element's scope is known. That happens on Initialized if the inherited Scope is already
' set, and otherwise on Loaded; an element that reaches Loaded with no scope throws. Each load or
' write raises PropertyChanged for "Item[]", the name WPF listens to for indexer bindings.
' GetEntry serializes the current value for Conf.Save.
Imports System.ComponentModel
Imports System.Windows
Imports pelnevio.Common.Utilities
Friend Class ConfigProxy : Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Sub RaisePropertyChanged(PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub
    Public Delegate Function SerializeToStringDelegate(value As Object) As String

    Private _Serializer As SerializeToStringDelegate
    Friend Property Serializer As SerializeToStringDelegate
        Get
            ' Without a custom serializer, values are stored using ToString, and Nothing becomes
            ' an empty string.
            If _Serializer Is Nothing Then
                _Serializer = Function(value)
                                  If value Is Nothing Then Return ""
                                  Return value.ToString
                              End Function
            End If
            Return _Serializer
        End Get
        Set(value As SerializeToStringDelegate)
            _Serializer = value
        End Set
    End Property

    Friend Function GetEntry() As Entry
        Return New Entry With {
            .Scope = Scope,
            .Key = Key,
            .Value = Serializer.Invoke(CurrentValue)
        }
    End Function

    Friend ReadOnly Property Scope As String
        Get
            ' The scope is read on every call, so it follows the inherited attached property.
            ' ScopeContext must not be Nothing here.
            Return CStr(ScopeContext.GetValue(Conf.ScopeProperty))
        End Get
    End Property

    Friend Property DefaultValue As String
    Friend Property ScopeContext As System.Windows.DependencyObject
    Friend Property TargetObject As FrameworkElement
    Friend Property Key As String
    Friend Property CurrentValue As Object

    Private bIsLoaded As Boolean = False

    Public Sub New(Context As DependencyObject, DefaultValue As String, keyName As String)
        Me.DefaultValue = DefaultValue
        Me.Key = keyName
        Me.ScopeContext = Context
        ' Only FrameworkElement targets get the Initialized and Loaded hooks. For other targets,
        ' the value loads on the first indexer read.
        Me.TargetObject = TryCast(Context, FrameworkElement)

        If TargetObject IsNot Nothing Then
            AddHandler TargetObject.Initialized, AddressOf ContextInitialized
        End If
    End Sub

    Private Sub GetDiskConfigurationValue()
        ' The flag is set before reading, so a failed read still counts as loaded and keeps
        ' DefaultValue instead of retrying.
        bIsLoaded = True
        Try
            CurrentValue = Conf.DiskConfiguration.GetValue(Scope, Key)
            If CurrentValue Is Nothing Then CurrentValue = DefaultValue
        Catch ex As Exception
            CurrentValue = DefaultValue
        End Try
    End Sub


    Private Sub ContextInitialized(sender As Object, e As System.EventArgs)
        ' Detaching first makes this handler run once. If no scope is inherited yet, loading waits
        ' for Loaded, when the element is attached to its tree.
        RemoveHandler TargetObject.Initialized, AddressOf ContextInitialized
        If Scope <> "" Then
            RemoveHandler TargetObject.Loaded, AddressOf ContextLoaded
            GetDiskConfigurationValue()
            RaisePropertyChanged("Item[]")
        Else
            AddHandler TargetObject.Loaded, AddressOf ContextLoaded
        End If
    End Sub


    Private Sub ContextLoaded(sender As Object, e As RoutedEventArgs)
        RemoveHandler TargetObject.Loaded, AddressOf ContextLoaded
        If Scope <> "" Then
            RemoveHandler TargetObject.Initialized, AddressOf ContextInitialized
            GetDiskConfigurationValue()
            RaisePropertyChanged("Item[]")
        Else
            ' An empty scope at Loaded means no ancestor set Conf.Scope, and this is treated as a
            ' markup error.
            Throw New ArgumentException("No configuration scope provided for: " & Key)
        End If
    End Sub


    Friend Sub SetValue(value As Object)
        CurrentValue = value
        RaisePropertyChanged("Item[]")
    End Sub

    ''' <summary>
    ''' itemKey is ignored, because each proxy serves exactly one key and the binding path only
    ''' selects the indexer.
    ''' </summary>
    Default Public Property Item(itemKey As String) As Object
        Get
            ' A read before initialization loads using whatever scope is visible at that moment,
            ' which may be empty.
            If Not bIsLoaded Then
                GetDiskConfigurationValue()
            End If
            Return CurrentValue
        End Get
        Set(value As Object)
            SetValue(value)
        End Set
    End Property

End Class
