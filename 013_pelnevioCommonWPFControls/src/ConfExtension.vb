' XAML markup extensions that bind a target property two-way to a named configuration value.
' ProvideValue captures the element being set and builds a ConfigBinding, which registers a proxy
' with Conf; the binding then produces the actual value. The double variant supplies a serializer
' that writes numbers with a period as the decimal separator, whatever the current culture.
Imports System.Windows
Imports System.Windows.Markup

Public Class ConfExtension
    Inherits MarkupExtension

    Private TargetObject As DependencyObject
    Private _MyName As String
    Public WriteOnly Property DefaultValue As String
        Set(value As String)
            _DefaultValue = value
        End Set
    End Property

    Private _DefaultValue As String

    ''' <inheritdoc/>
    Public Sub New(MyName As String)

        _MyName = MyName
    End Sub

    Public Overrides Function ProvideValue(ByVal serviceProvider As System.IServiceProvider) As Object
        Dim provideValueTarget As IProvideValueTarget = CType(serviceProvider, IProvideValueTarget)
        TargetObject = CType(provideValueTarget.TargetObject, DependencyObject)
        Return New ConfigBinding(_MyName, TargetObject, _DefaultValue, StringSerializer).ProvideValue(serviceProvider)
    End Function

    ''' <summary>
    ''' Returning Nothing makes the proxy fall back to its default ToString serializer.
    ''' </summary>
    Friend Overridable ReadOnly Property StringSerializer As ConfigProxy.SerializeToStringDelegate
        Get
            Return Nothing
        End Get
    End Property

End Class

Public Class ConfDblExtension
    Inherits ConfExtension

    ''' <inheritdoc/>
    Public Sub New(MyName As String)
        MyBase.New(MyName)
    End Sub

    Private nfi As System.Globalization.NumberFormatInfo

    Friend Overrides ReadOnly Property StringSerializer As ConfigProxy.SerializeToStringDelegate
        Get
            If nfi Is Nothing Then
                nfi = New System.Globalization.NumberFormatInfo
                nfi.NumberDecimalSeparator = "."
            End If

            ' Strings are parsed first, so "2.50" becomes 2.5 and is stored as "2.5". Other values
            ' go through CDbl, and both paths format with the same period separator.
            Return Function(value) If(TypeOf value Is String, Double.Parse(CStr(value), nfi), CDbl(value)).ToString(nfi)
        End Get
    End Property

End Class
