' Stat options for date values: whether ages are computed and against which date, plus the
' resolutions used for dates and ages. Setters raise PropertyChanged and OptionsChanged, inherited
' from StatOptionsBase, only when the stored value actually changes.
Imports System.Xml.Serialization
Imports pelnevio.Common.Utilities

Namespace Behaviors
    <XmlType("DateStatOptions")>
    Public Class DateStatOptions
        Inherits StatOptionsBase

        <XmlAttribute>
        Public Overloads Property CalculateAge As Boolean
            Set(value As Boolean)
                ' Xor on two Booleans is True only when they differ, so setting True while already
                ' True raises no event.
                If value Xor _CalculateAge Then
                    _CalculateAge = value
                    RaiseOptionsChanged(NameOf(CalculateAge))
                End If
            End Set
            Get
                Return _CalculateAge
            End Get
        End Property
        Private _CalculateAge As Boolean

        ''' <summary>
        ''' Defaults to today's date when the object is created; unlike the other options, setting
        ''' it raises no change event.
        ''' </summary>
        <XmlAttribute>
        Public Property AgeCalculationDate As Date = DateTime.Now.Date

        <XmlAttribute>
        Public Overloads Property DateResolution As DateResolutions
            Set(value As DateResolutions)
                If _DateResolution <> value Then
                    _DateResolution = value
                    RaiseOptionsChanged(NameOf(DateResolution))
                End If
            End Set
            Get
                Return _DateResolution
            End Get
        End Property
        ''' <summary>
        ''' Month is the default for both the date and the age resolution.
        ''' </summary>
        Private _DateResolution As DateResolutions = DateResolutions.Month

        <XmlAttribute>
        Public Overloads Property AgeResolution As AgeResolutions
            Set(value As AgeResolutions)
                If _AgeResolution <> value Then
                    _AgeResolution = value
                    RaiseOptionsChanged(NameOf(AgeResolution))
                End If
            End Set
            Get
                Return _AgeResolution
            End Get
        End Property
        Private _AgeResolution As AgeResolutions = AgeResolutions.Month


    End Class
End Namespace
