' Extends MaterialTabItem with title, subtitle and page-template dependency properties for its
' default style to display. Title and subtitle are typed Object, so either text or whole elements
' can be assigned; all three default to Nothing. The shared constructor makes WPF apply the style
' keyed by MaterialWizardPage rather than the inherited tab item style.
Imports System.Windows
Imports Xceed.Wpf.Toolkit

Public Class MaterialWizardPage
	Inherits MaterialTabItem

#Region "TitleContent"

	Public Shared ReadOnly TitleContentProperty As DependencyProperty = DependencyProperty.Register("TitleContent", GetType(Object), GetType(MaterialWizardPage), New PropertyMetadata(Nothing))
	Public Property TitleContent As Object
		Get
			Return MyBase.GetValue(TitleContentProperty)
		End Get
		Set(ByVal value As Object)
			MyBase.SetValue(TitleContentProperty, value)
		End Set
	End Property

#End Region 'TitleContent

#Region "SubTitleContent"

	Public Shared ReadOnly SubTitleContentProperty As DependencyProperty = DependencyProperty.Register("SubTitleContent", GetType(Object), GetType(MaterialWizardPage), New PropertyMetadata(Nothing))
	Public Property SubTitleContent As Object
		Get
			Return MyBase.GetValue(SubTitleContentProperty)
		End Get
		Set(ByVal value As Object)
			MyBase.SetValue(SubTitleContentProperty, value)
		End Set
	End Property

#End Region 'SubTitleContent

#Region "PageContentTemplate"

	''' <summary>
	''' Independent of the inherited ContentTemplate; which of the two the page actually renders is
	''' decided by the style.
	''' </summary>
	Public Shared ReadOnly PageContentTemplateProperty As DependencyProperty = DependencyProperty.Register("PageContentTemplate", GetType(DataTemplate), GetType(MaterialWizardPage), New PropertyMetadata(Nothing))
	Public Property PageContentTemplate As DataTemplate
		Get
			Return MyBase.GetValue(PageContentTemplateProperty)
		End Get
		Set(ByVal value As DataTemplate)
			MyBase.SetValue(PageContentTemplateProperty, value)
		End Set
	End Property

#End Region 'PageContentTemplate

	Shared Sub New()
		DefaultStyleKeyProperty.OverrideMetadata(GetType(MaterialWizardPage), New FrameworkPropertyMetadata(GetType(MaterialWizardPage)))
	End Sub
End Class
