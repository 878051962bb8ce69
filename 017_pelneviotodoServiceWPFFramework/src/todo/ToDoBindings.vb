Imports System.Diagnostics.CodeAnalysis
Imports pelnevio.todoService.WPFFramework.ScriptingService
Imports System.Windows.Data
Imports System.Windows.Markup
Imports pelnevio.Common.WPFControls
Imports pelnevio.Common.Logging
Imports pelnevio.todoService.WPFFramework.ViewModel
Imports pelnevio.todoService.Definition

Namespace todo

    Public MustInherit Class [CommandBindingBase](Of T As ScriptCommandBase)
        Inherits MarkupExtension

        Public Property Script As String
        ''' <summary>
        ''' An empty string means no parameter, and GetCommandPath then uses the one-argument
        ''' UserCommandPath constructor.
        ''' </summary>
        Public Property Parameter As String = ""

        Private Function GetCommandPath() As UserCommandPath
            If Parameter = "" Then
                Return New UserCommandPath(Script)
            Else
                Return New UserCommandPath(Script, Parameter)
            End If
        End Function

        Public Sub New(pathToScript As String)
            Script = pathToScript
        End Sub

        Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
            ' Activator looks for a T constructor that takes the resource and a UserCommandPath;
            ' if there is none, it throws when the markup loads. The service provider is ignored,
            ' and each call creates a new command instance.
            Return CType([Activator].CreateInstance(GetType(T), WPFServiceLocator.ClientEnvironment.Script.Resource, GetCommandPath()), T)
        End Function
    End Class

    Public Class GetTemplate
        Inherits CommandBindingBase(Of ScriptCommands.CreateNewObject)

        ''' <summary>
        ''' Alias for Parameter, so XAML can name a definition; for example, Definition=Task leads
        ''' to UserCommandPath(Script, "Task").
        ''' </summary>
        Public Property Definition As String
            Get
                Return Parameter
            End Get
            Set(value As String)
                Parameter = value
            End Set
        End Property

        Public Sub New(pathToScript As String)
            MyBase.New(pathToScript)
        End Sub
    End Class

    Public Class Test2
        Inherits MarkupExtension

        Public Sub New()

        End Sub

        Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
            Throw New NotImplementedException()
        End Function
    End Class

End Namespace


Namespace todo
''' <summary>
''' Builds the same one-way SubObjects[key].Children path as SubObjects further down.
''' </summary>
Public Class Manipulate
    Inherits Binding

    Public Sub New(path As String)
        MyBase.New(String.Format("SubObjects[{0}].Children", path))
        Me.Mode = BindingMode.OneWay
    End Sub
End Class

Public Class ViewModel
    Inherits Binding

    Public Sub New(path As String)
        ' No mode is set, so the target property's default binding mode applies; the same holds
        ' for Resource.
        MyBase.New(String.Format("ViewModel[{0}]", path))
    End Sub
End Class

Public Class Resource
    Inherits Binding

    Public Sub New(path As String)
        MyBase.New(String.Format("Resources[{0}]", path))
    End Sub
End Class

Public Class SubObjects
    Inherits Binding

    Public Sub New(path As String)
        MyBase.New(String.Format("SubObjects[{0}].Children", path))
        Me.Mode = BindingMode.OneWay
    End Sub
End Class

Public Class Value
    Inherits Binding

    Public Sub New(path As String)
        ' Two-way with LostFocus: an edit is written back to PropertyValue[key].Value when the
        ' control loses focus.
        MyBase.New(String.Format("PropertyValue[{0}].Value", path))
        Me.Mode = BindingMode.TwoWay
        Me.UpdateSourceTrigger = UpdateSourceTrigger.LostFocus
    End Sub
End Class

Public Class Text
    Inherits Binding
    Public Sub New(path As String)
        MyBase.New(String.Format("PropertyValue[{0}].FormattedValue", path))
        Me.Mode = BindingMode.OneWay
    End Sub
End Class

Public Class [Property]
    Inherits Binding
    Public Sub New(path As String)
        MyBase.New(String.Format("Property[{0}]", path))
        Me.Mode = BindingMode.OneWay
    End Sub
End Class

Public Class ModelValue
    Inherits Binding
    Public Sub New(path As String)
        ' ModelValue and Def read other members of the same PropertyValue[key] entry, one way
        ' only.
        MyBase.New(String.Format("PropertyValue[{0}].ModelValue", path))
        Me.Mode = BindingMode.OneWay
    End Sub
End Class

Public Class Def
    Inherits Binding

    Public Sub New(path As String)
        MyBase.New(String.Format("PropertyValue[{0}].Definition", path))
        Me.Mode = BindingMode.OneWay
    End Sub
End Class


Public Class [Const]
    Inherits MarkupExtension

    ''' <summary>
    ''' Lets XAML pass a literal string where a markup extension is expected; the empty constructor
    ''' leaves Value as Nothing until it is set.
    ''' </summary>
    Public Property Value As String

    Public Sub New(v As String)
        Value = v
    End Sub

    Public Sub New()
    End Sub

    Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
        Return [Value]
    End Function
End Class


Public Class [Params]
    Inherits MultiBinding

    ''' <summary>
    ''' A single converter instance serves every Params binding, so any state it kept would be
    ''' shared among them.
    ''' </summary>
    Private Shared ParameterConverter As New MultiBindingToArrayConverter()

    Public Sub New()
        MyBase.Converter = ParameterConverter
    End Sub
End Class

Public Class [Data]
    Inherits Binding

    Private Shared DataConverter As New ViewObjectToJsonDataConverter()

    ''' <summary>
    ''' Without a path, the source is the DataContext itself, which the converter then serializes.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        MyBase.Converter = DataConverter
    End Sub

    Public Sub New(path As String)
        MyBase.New(path)
        MyBase.Converter = DataConverter
    End Sub

    <ValueConversion(GetType(Object), GetType(String))>
    Public Class ViewObjectToJsonDataConverter
        Implements IValueConverter

        Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            ' This default is returned when the value is Nothing, of another type, or when
            ' serialization throws: an empty JSON object.
            Dim result As String = "{}"

            Try
                If value IsNot Nothing Then
                    If TypeOf value Is ViewServiceObject Then
                        ' A ViewServiceObject is unwrapped through its Target before the model's
                        ' JSON is requested.
                        result = DirectCast(value, ViewServiceObject).Target.GetModel.GetJSON
                    ElseIf TypeOf value Is ServiceModel.ServiceObject Then
                        result = DirectCast(value, ServiceModel.ServiceObject).GetModel.GetJSON
                    End If
                End If
            Catch ex As Exception
                ' Failures are logged as warnings and swallowed, so the binding still receives {}.
                log.Warn(ex, "Error while stringifying JSON")
            End Try

            Return result
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function
    End Class
End Class
End Namespace
