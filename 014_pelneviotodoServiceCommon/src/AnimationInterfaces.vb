''' <summary>
''' Pairs an animation handler with a provider that asynchronously animates toward a target value.
''' </summary>
Public Interface IAnimationHandler2
  Property AnimationProvider As IAnimationProvider
End Interface

Public Interface IAnimationProvider
  Function StartAnimation(id As AnimationTypes, targetValue As Double) As Task(Of AnimationResult)
End Interface
