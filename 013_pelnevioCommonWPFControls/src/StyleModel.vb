' Holds the current theme: a primary and an accent color name, the element colors loaded from the
' palette file for that pair, and a cache of swatches per color. LoadStyle is the entry point. It
' sets both names, reads colors_<primary>_<accent>.xml into the element dictionary, and then
' raises change notifications so that bound colors and brushes refresh. Color must not be read
' before a palette is loaded, because the dictionary indexer throws KeyNotFoundException for a
' missing key.
Imports System.Windows
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Xml
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities.Interfaces
Imports GalaSoft.MvvmLight

Public Class StyleModel
    Inherits ObservableObject
    Implements IUniqueModel

    Public Enum MDColorVariants
        Standard
        V50
        V100
        V200
        V300
        V400
        V500
        V600
        V700
        V800
        V900
        VA100
        VA200
        VA400
        VA700
    End Enum

    Public Enum MDColorElements
        primary
        primary_dark
        primary_light
        accent
        primary_text
        secondary_text
        icons
        divider
        background
    End Enum

    Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger)

    Public Sub New()
    End Sub

    Private _PrimaryColorID As MDColor.MDColorNames = MDColor.MDColorNames.cyan
    Public Property PrimaryColorID As MDColor.MDColorNames
        Get
            Return _PrimaryColorID
        End Get
        Set(value As MDColor.MDColorNames)
            ' Notifies only on a real change. It does not reload the element colors; that takes a
            ' call to LoadStyle.
            If _PrimaryColorID <> value Then
                _PrimaryColorID = value
                RaisePropertyChanged("PrimaryColorID")
            End If
        End Set
    End Property

    Private _AccentColorID As MDColor.MDColorNames = MDColor.MDColorNames.teal
    Public Property AccentColorID As MDColor.MDColorNames
        Get
            Return _AccentColorID
        End Get
        Set(value As MDColor.MDColorNames)
            If _AccentColorID <> value Then
                _AccentColorID = value
                RaisePropertyChanged("AccentColorID")
            End If
        End Set
    End Property

    Public ReadOnly Property PrimaryVariants As IEnumerable(Of KeyValuePair(Of String, Color))
        Get
            ' Reading the variants loads and caches the swatch for the current primary name if it
            ' is not yet cached.
            Return Swatch(PrimaryColorID).Colors
        End Get
    End Property

    Public ReadOnly Property AccentVariants As IEnumerable(Of KeyValuePair(Of String, Color))
        Get
            Return Swatch(AccentColorID).Colors
        End Get
    End Property

    Private _Swatches As New Dictionary(Of MDColor.MDColorNames, MDColorSwatch)
    ''' <summary>
    ''' Without an argument this returns the V500 variant of the current primary swatch. Like
    ''' Accent, it yields Transparent for a variant the swatch lacks.
    ''' </summary>
    Public ReadOnly Property Primary(Optional var As MDColorVariants = MDColorVariants.V500) As Color
        Get
            Return Swatch(PrimaryColorID)(var)
        End Get
    End Property

    Public ReadOnly Property Accent(Optional var As MDColorVariants = MDColorVariants.V500) As Color
        Get
            Return Swatch(AccentColorID)(var)
        End Get
    End Property

    Public ReadOnly Property Swatch(color As MDColor.MDColorNames) As MDColorSwatch
        Get
            ' Each swatch is read from its resource once per StyleModel and kept for later
            ' lookups.
            If Not _Swatches.ContainsKey(color) Then
                _Swatches(color) = New MDColorSwatch(color)
            End If
            Return _Swatches(color)
        End Get
    End Property

    Private _Colors As New Dictionary(Of String, Color)
    Public Property Color(id As MDColorElements) As Color
        Get
            ' Element colors are stored under md_color_<element>, for example md_color_divider, so
            ' the palette files must use that key form.
            Return _Colors($"md_color_{id.ToString}")
        End Get
        Set(value As Color)
            _Colors($"md_color_{id.ToString}") = value
            RaisePropertyChanged("Color")

        End Set
    End Property

    Public ReadOnly Property Brush(id As MDColorElements) As SolidColorBrush
        Get
            ' Returns a new brush holding a snapshot of the current element color.
            Return New SolidColorBrush(Color(id))
        End Get
    End Property

    Public ReadOnly Property UniqueModelKey As String Implements IUniqueModel.UniqueModelKey
        Get
            ' For the defaults cyan and teal the key is cyan_teal.
            Return $"{_PrimaryColorID.ToString}_{_AccentColorID.ToString}"
        End Get
    End Property

    Public Sub LoadStyle(primaryColorID As String, secondaryColorID As String)
        Try
            ' Enum.Parse here is case-sensitive and also accepts numeric strings. Any failure in
            ' parsing or loading is logged as a warning and the teal/grey palette is loaded
            ' instead. A failure in that fallback load propagates to the caller.
            Dim primaryID As MDColor.MDColorNames = CType([Enum].Parse(GetType(MDColor.MDColorNames), primaryColorID), MDColor.MDColorNames)
            Dim secondaryID As MDColor.MDColorNames = CType([Enum].Parse(GetType(MDColor.MDColorNames), secondaryColorID), MDColor.MDColorNames)

            LoadStyle(primaryID, secondaryID)
        Catch ex As Exception
            log.Warn(ex, "Error while loading Style", Nothing)
            LoadStyle(MDColor.MDColorNames.teal, MDColor.MDColorNames.grey)
        End Try
    End Sub

    Public Sub LoadStyle(primaryColorID As MDColor.MDColorNames, secondaryColorID As MDColor.MDColorNames)
        ' Setting both names first raises their notifications and fixes the file name that the
        ' parameterless LoadStyle reads.
        Me.PrimaryColorID = primaryColorID
        Me.AccentColorID = secondaryColorID
        LoadStyle()
    End Sub

    Public Sub LoadStyle()
        ' For primary cyan and accent teal this reads palettes/colors_cyan_teal.xml. Keys are
        ' copied as they are, so entries from an earlier palette stay unless the new file
        ' overwrites them.
        Using xr As Xml.XmlReader = Xml.XmlReader.Create(Application.GetResourceStream(New Uri($"pack://application:,,,/galroZa;component/palettes/colors_{PrimaryColorID}_{AccentColorID}.xml")).Stream)
            Dim dict As ResourceDictionary = CType(XamlReader.Load(xr), ResourceDictionary)
            For Each key In dict.Keys
                _Colors(key.ToString()) = CType(dict(key), Color)
            Next
            ' Background is always set to WhiteSmoke after loading, whatever the palette file
            ' holds.
            _Colors("md_color_background") = Colors.WhiteSmoke
            ' The notifications go out only after every key is copied, so bindings refresh against
            ' the complete palette.
            RaisePropertyChanged("Color")
            RaisePropertyChanged("Brush")
            RaisePropertyChanged("Accent")
            RaisePropertyChanged("Primary")
            RaisePropertyChanged("PrimaryVariants")
            RaisePropertyChanged("AccentVariants")
        End Using
    End Sub

End Class
