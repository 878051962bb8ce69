Imports System.Windows.Controls.Primitives

Public Class IconLibrary

	''' <summary>
	''' Without InitializeComponent, _ItemsList and FontSizeSlider stay Nothing.
	''' </summary>
	Public Sub New()
		' Dieser Aufruf ist für den Designer erforderlich.
		InitializeComponent()

		' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
	End Sub

End Class
