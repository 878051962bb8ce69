' Turns named palette colors and their variants into brushes or colors for XAML. The two markup
' extensions build a one-way binding whose source is ExportResources.CurrentStyle and whose path
' selects either a swatch variant or a style element. Each then wraps that binding in a
' SolidColorBrush or hands the binding itself to the target. MDColor pairs each color name with a
' display label and an application resource key. MDColorSwatch loads one color's variants from an
' embedded XAML resource dictionary, keyed by the variant name without its leading letter.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Markup
Imports System.Windows.Media

Namespace Extensions
<DefaultProperty("ColorName")>
Public Class MDColor
    Inherits MarkupExtension
    Public Sub New()
        MyBase.New()
    End Sub

    Public Enum ReturnModes
        AsSolidColorBrush
        AsColor
    End Enum
    ''' <summary>
    ''' The defaults give teal at variant V500 with full opacity, returned as a SolidColorBrush.
    ''' </summary>
    Public Property ColorName As Global.pelnevio.Common.WPFControls.MDColor.MDColorNames = Global.pelnevio.Common.WPFControls.MDColor.MDColorNames.teal
    Public Property Opacity As Double = 1.0R
    Public Property ColorVariant As StyleModel.MDColorVariants = StyleModel.MDColorVariants.V500

    Public Property ReturnAs As ReturnModes = ReturnModes.AsSolidColorBrush
    Public Overrides Function ProvideValue(serviceProvider As System.IServiceProvider) As Object
        Dim defaultColor = ExportResources.CurrentStyle.Swatch(ColorName)(StyleModel.MDColorVariants.V200)

        ' With ColorName teal and ColorVariant V700 the path is Swatch[teal].Color[V700]. The
        ' swatch indexer takes the color name, and the swatch's Color indexer then takes the
        ' variant, which MDColorSwatch maps to the key 700.
        Dim path = New PropertyPath($"Swatch[{ColorName.ToString}].Color[{ColorVariant.ToString}]")
        Dim colorBinding = New Binding() With {
            .Path = path,
            .Mode = BindingMode.OneWay,
            .Source = ExportResources.CurrentStyle}

        Select Case ReturnAs
            Case ReturnModes.AsSolidColorBrush
                ' Opacity is set on the brush rather than on the color. The brush's Color is
                ' bound, not copied, so it follows the binding source instead of staying fixed at
                ' creation.
                Dim scb As SolidColorBrush = New SolidColorBrush With {.Opacity = Opacity}
                BindingOperations.SetBinding(scb, SolidColorBrush.ColorProperty, colorBinding)
                Return scb
            Case ReturnModes.AsColor
                ' A Binding's own ProvideValue yields a binding expression when the target is a
                ' dependency property, so the target gets a live binding rather than a fixed Color
                ' value.
                Return colorBinding.ProvideValue(serviceProvider)
        End Select
        ' Only a ReturnAs value outside the enum reaches this line.
        Return Nothing
    End Function
End Class

<MarkupExtensionReturnType(GetType(Brush))>
<DefaultProperty("Color")>
Public Class MDStyle
    Inherits MarkupExtension

    Public Enum ReturnModes
        AsSolidColorBrush
        AsColor
    End Enum

    ''' <summary>
    ''' Lets the extension be built with its element given up front. The parameterless constructor
    ''' passes background.
    ''' </summary>
    Public Sub New(col As StyleModel.MDColorElements)
        MyBase.New()
        Color = col
    End Sub

    Public Sub New()
        Me.New(StyleModel.MDColorElements.background)
    End Sub

    Public Property Opacity As Double = 1.0R
    Public Property Color As StyleModel.MDColorElements = StyleModel.MDColorElements.background
    Public Property ColorVariant As StyleModel.MDColorVariants = StyleModel.MDColorVariants.Standard

    Public Property ReturnAs As ReturnModes = ReturnModes.AsSolidColorBrush
    Public Overrides Function ProvideValue(serviceProvider As System.IServiceProvider) As Object
        Dim path As PropertyPath
        ' Only primary and accent honour ColorVariant, and only when it is not Standard. Primary
        ' with V700 gives Primary[V700], while divider with V700 gives Color[divider] and primary
        ' with Standard gives Color[primary].
        If Color = StyleModel.MDColorElements.primary AndAlso ColorVariant <> StyleModel.MDColorVariants.Standard Then
            path = New PropertyPath("Primary[" & ColorVariant.ToString & "]")
        ElseIf Color = StyleModel.MDColorElements.accent AndAlso ColorVariant <> StyleModel.MDColorVariants.Standard Then
            path = New PropertyPath("Accent[" & ColorVariant.ToString & "]")
        Else
            path = New PropertyPath("Color[" & Color.ToString & "]")
        End If

        If path Is Nothing Then Return Nothing

        Dim styleBinding = New Binding() With {
            .Path = path,
            .Mode = BindingMode.OneWay,
            .Source = ExportResources.CurrentStyle}

        Select Case ReturnAs
            Case ReturnModes.AsSolidColorBrush
                ' As in MDColor, opacity belongs to the brush, and its Color stays bound to the
                ' chosen style element.
                Dim scb As SolidColorBrush = New SolidColorBrush With {.Opacity = Opacity}
                BindingOperations.SetBinding(scb, SolidColorBrush.ColorProperty, styleBinding)
                Return scb
            Case ReturnModes.AsColor
                Return styleBinding.ProvideValue(serviceProvider)
        End Select
        Return Nothing
    End Function
End Class
End Namespace

''' <summary>
''' Describes one palette color: its name, a display label and the application resource key
''' md_palette_&lt;name&gt;, from which Color reads the actual value.
''' </summary>
Public Class MDColor
    Implements Utilities.Interfaces.IUniqueModel

    Public Enum MDColorNames
        red
        pink
        purple
        deep_purple
        indigo
        blue
        light_blue
        cyan
        teal
        green
        light_green
        lime
        yellow
        amber
        orange
        deep_orange
        brown
        grey
        blue_grey
    End Enum

    Public Property Label As String
    Public Property ID As MDColorNames
    Public ReadOnly Property ResourceKey As String
        Get
            Return $"md_palette_{ID.ToString}"
        End Get
    End Property

    Public ReadOnly Property Color As Windows.Media.Color
        Get
            ' FindResource searches the application's resources. The result is unboxed to a Color,
            ' so a resource of any other type throws InvalidCastException.
            Dim resourceValue = Application.Current.FindResource(ResourceKey)
            If resourceValue Is Nothing Then Return Nothing
            Return CType(resourceValue, System.Windows.Media.Color)
        End Get
    End Property

    Public ReadOnly Property Brush As Brush
        Get
            ' Each call returns a new brush holding the color as read at that moment.
            Return New SolidColorBrush(Color)
        End Get
    End Property

    Public Sub New(label As String, iD As MDColorNames)
        Me.Label = label
        Me.ID = iD
    End Sub
    Private Shared _MDColors As List(Of MDColor)
    Public Shared ReadOnly Property MDColors As List(Of MDColor)
        Get
            ' Built on first access and reused after that. It holds one entry per MDColorNames
            ' member, in enum order, each with its display label.
            If _MDColors Is Nothing Then
                _MDColors = New List(Of MDColor)
                With _MDColors
                    .Add(New MDColor("Rot", MDColorNames.red))
                    .Add(New MDColor("Pink", MDColorNames.pink))
                    .Add(New MDColor("Violett", MDColorNames.purple))
                    .Add(New MDColor("Tiefviolett", MDColorNames.deep_purple))
                    .Add(New MDColor("Indigoblau", MDColorNames.indigo))
                    .Add(New MDColor("Blau", MDColorNames.blue))
                    .Add(New MDColor("Hellblau", MDColorNames.light_blue))
                    .Add(New MDColor("Türkis", MDColorNames.cyan))
                    .Add(New MDColor("Seegrün", MDColorNames.teal))
                    .Add(New MDColor("Grün", MDColorNames.green))
                    .Add(New MDColor("Hellgrün", MDColorNames.light_green))
                    .Add(New MDColor("Limette", MDColorNames.lime))
                    .Add(New MDColor("Gelb", MDColorNames.yellow))
                    .Add(New MDColor("Bernstein", MDColorNames.amber))
                    .Add(New MDColor("Orange", MDColorNames.orange))
                    .Add(New MDColor("Tief Orange", MDColorNames.deep_orange))
                    .Add(New MDColor("Braun", MDColorNames.brown))
                    .Add(New MDColor("Grau", MDColorNames.grey))
                    .Add(New MDColor("Blau-Grau", MDColorNames.blue_grey))
                End With
            End If
            Return _MDColors
        End Get
    End Property
    Public Shared ReadOnly Property MDColor(id As MDColorNames) As MDColor
        Get
            ' First throws InvalidOperationException when no entry matches. Since the list covers
            ' every name, only a value outside the enum can cause that.
            Return (From c In MDColors Where c.ID = id).First
        End Get
    End Property

    Public ReadOnly Property UniqueModelKey As String Implements Utilities.Interfaces.IUniqueModel.UniqueModelKey
        Get
            Return ResourceKey
        End Get
    End Property
End Class

''' <summary>
''' Holds every variant color of one palette color, loaded once when the swatch is created.
''' </summary>
Public Class MDColorSwatch
    Private _ID As MDColor.MDColorNames
    Default Public ReadOnly Property Color(id As StyleModel.MDColorVariants) As Color
        Get
            ' Drops the first letter of the variant name, so V500 becomes 500 and VA200 becomes
            ' A200. A key the swatch lacks yields Transparent instead of an exception.
            Dim index = Right(id.ToString, Len(id.ToString) - 1)
            If _Colors.ContainsKey(index) Then
                Return _Colors(index)
            End If
            Return System.Windows.Media.Colors.Transparent
        End Get
    End Property

    Private _Colors As New Dictionary(Of String, Color)
    ''' <summary>
    ''' Exposes the loaded variants as key/color pairs, which StyleModel passes on as
    ''' PrimaryVariants and AccentVariants.
    ''' </summary>
    Public ReadOnly Property Colors As IEnumerable(Of KeyValuePair(Of String, Color))
        Get
            Return _Colors
        End Get
    End Property

    Public Sub New(id As MDColor.MDColorNames)
        _ID = id
        ' Reads the embedded XAML resource swatches/<name>.xml as a ResourceDictionary and copies
        ' each entry as a Color under the string form of its key. An entry that is not a Color
        ' makes CType throw, and then no swatch is created.
        Using xr As Xml.XmlReader = Xml.XmlReader.Create(Application.GetResourceStream(New Uri($"pack://application:,,,/galroZa;component/swatches/{_ID.ToString}.xml")).Stream)
            Dim dict As ResourceDictionary = CType(XamlReader.Load(xr), ResourceDictionary)
            For Each key In dict.Keys
                _Colors(key.ToString) = CType(dict(key), Color)
            Next
        End Using
    End Sub


End Class
