''' <summary>
''' Presents the body of an XML-backed object as editable text that is loaded on demand and saved on
''' request. The first read of Text copies XMLBody into a local buffer. Edits stay in that buffer
''' until Update writes them back, and Undo reloads the buffer from the source. TextWrapperBase
''' supplies the observable base and the TextType tag, which is XML here.
''' </summary>
Public Class XMLServiceObjectTextWrapper
    Inherits TextWrapperBase

    Public Sub New(source As InternalObjectXMLBase)
        _TextType = TextWrapperBase.TextTypes.XML
        _Source = source
    End Sub

    Private _Source As InternalObjectXMLBase
    Private IsLoaded As Boolean = False
    Private _Text As String = ""

    Public Overrides Property Text As String
        Get
            If Not IsLoaded Then
                _Text = _Source.XMLBody
                IsLoaded = True
            End If

            Return _Text
        End Get
        Set(value As String)
            _Text = value
            IsLoaded = True
            RaisePropertyChanged("Text")
        End Set
    End Property

    ''' <summary>
    ''' Writes nothing if Text was never read or set, so an untouched wrapper leaves the source as
    ''' it is.
    ''' </summary>
    Public Overrides Sub Update()
        If IsLoaded Then _Source.XMLBody = _Text
    End Sub

    ''' <summary>
    ''' Afterwards the buffer matches the source, so a later Update writes back the same body.
    ''' </summary>
    Public Overrides Sub Undo()
        _Text = _Source.XMLBody
        RaisePropertyChanged("Text")
    End Sub

End Class

Public MustInherit Class TextWrapperBase
    Inherits GalaSoft.MvvmLight.ObservableObject

    Public Enum TextTypes
        Plain
        XML
        JSON
        Javascript
    End Enum

    Protected _TextType As TextTypes = TextTypes.Plain
    Public ReadOnly Property TextType As TextTypes
        Get
            Return _TextType
        End Get
    End Property

    Public MustOverride Property Text As String

    Public MustOverride Sub Update()
    Public MustOverride Sub Undo()

End Class
