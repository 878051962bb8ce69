''' <summary>
''' A serializable choice whose value and text are XML attributes and whose description is the
''' element text. An empty or missing text falls back to the value. ChoiceValueLong gives the value
''' as an integer, or -1 when conversion fails, for example for "abc".
''' </summary>
Public Class DefinitionChoiceBasic
    Inherits pelnevio.todoService.DefinitionChoiceBase

    <Xml.Serialization.XmlAttribute("Val")>
    Public Overrides Property ChoiceValue As String

    <Xml.Serialization.XmlAttribute("Text")>
    Public Overrides Property ChoiceText As String
        Get
            If _Text = "" Then
                Return ChoiceValue
            Else
                Return _Text
            End If
        End Get
        Set(value As String)
            _Text = value
        End Set
    End Property
    Private _Text As String

    <Xml.Serialization.XmlText>
    Public Property Description As String

    <Xml.Serialization.XmlIgnore>
    Public ReadOnly Property ChoiceValueLong As Integer
        Get
            Try
                Return CInt(ChoiceValue)
            Catch ex As System.Exception
                Return -1
            End Try
        End Get
    End Property


End Class
