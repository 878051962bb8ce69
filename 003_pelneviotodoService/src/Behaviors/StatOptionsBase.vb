' Base for stat option sets that notify listeners. Each effective change raises PropertyChanged
' with the property name, then the parameterless OptionsChanged. Subclasses route their setters
' through RaiseOptionsChanged to get both events.
Imports System.ComponentModel
Imports System.Xml.Serialization

Namespace Behaviors
    Public MustInherit Class StatOptionsBase
        Inherits LabeledBehaviorBase
        Implements INotifyPropertyChanged

        <XmlAttribute>
        Public Overloads Property IgnoreEmpty As Boolean
            Set(value As Boolean)
                ' Only a real change raises events, so reassigning the current value is silent.
                If value <> _IgnoreEmpty Then
                    _IgnoreEmpty = value
                    RaiseOptionsChanged(NameOf(IgnoreEmpty))
                End If
            End Set
            Get
                Return _IgnoreEmpty
            End Get
        End Property
        Private _IgnoreEmpty As Boolean

        Public Event OptionsChanged()

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Sub RaiseOptionsChanged(PropertyName As String)
            ' PropertyChanged is raised first, then OptionsChanged, which carries no property
            ' name.
            RaisePropertyChanged(PropertyName)

            RaiseEvent OptionsChanged()
        End Sub

        Public Sub RaisePropertyChanged(PropertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
        End Sub
    End Class
End Namespace
