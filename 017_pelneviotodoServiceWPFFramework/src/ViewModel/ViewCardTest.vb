' Supplies a fixed set of 18 sample cards implementing IResponsiveItem, each with a title, content
' text and a size, created on first access and reused afterwards.
Imports System.Collections.ObjectModel
Imports System.Xml.Serialization
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.WPFControls
Imports pelnevio.todoService
Imports pelnevio.todoService.ViewModel

Namespace ViewModel

    Public Class ViewCardTest
        Inherits ConfirmableViewModelBase

        Public Sub New(desc As ViewModelDescriptorBase)
            MyBase.New(desc)
        End Sub


        Public ReadOnly Property Cards As ObservableCollection(Of TestCard)
            Get
                ' Built once; every later access returns the same collection instance, so bindings
                ' keep one list.
                If _Cards Is Nothing Then
                    _Cards = New ObservableCollection(Of TestCard)
                    For i = 1 To 18
                        _Cards.Add(New TestCard(i))
                    Next
                End If
                Return _Cards
            End Get
        End Property
        Private _Cards As ObservableCollection(Of TestCard)

        ''' <summary>
        ''' XmlType names this descriptor "Cards" when serialized; the base constructor ties it to
        ''' ViewCardTest.
        ''' </summary>
        <XmlType("Cards")>
        Public Class Descriptor

            Inherits ViewModelDescriptorBase

            Public Sub New()
                MyBase.New(GetType(ViewCardTest))
            End Sub

        End Class

        Public Class TestCard
            Implements IResponsiveItem
            Public Sub New(index As Integer)
                Title = "Sektion #" & index.ToString
                Content = "Inhalt #" & index.ToString
                ' Sizes cycle by index mod 4: cards 4, 8, 12 and 16 are double, 3, 7, 11 and 15
                ' half, the rest normal; the auto-property's backing field is set directly.
                Select Case index Mod 4
                    Case 0
                        _ItemSize = ItemSizes.DoubleSize
                    Case 1, 2
                        _ItemSize = ItemSizes.NormalSize
                    Case 3
                        _ItemSize = ItemSizes.HalfSize
                End Select
            End Sub

            Public Property Title As String
            Public Property Content As String

            Public Property ItemSize As ItemSizes Implements IResponsiveItem.ItemSize
        End Class

    End Class

End Namespace
