' Shared helpers for the service. They pick random names from embedded resource lists, build the
' release feed URL for a branch, attach weak event handlers, and convert dates to and from doubles
' at a chosen resolution. They also look up resources by walking a type's inheritance chain. The
' members work independently: the resolution-based date conversions share one factor table, and
' the resource lookup logs failures through the module's logger.
Imports pelnevio.Common.Logging

Public Module Utilities
    ' The release feed (Squirrel) as a format with {0} for the branch folder: the appSetting
    ' ReleaseFeedUrl (the program's App.config points it at this machine's feed), else the given one.
    Private Const DEFAULT_SOURCE_URL As String = "https://download.example/win/{0}"
    Private ReadOnly Property SOURCE_URL As String
        Get
            Dim configured As String = System.Configuration.ConfigurationManager.AppSettings("ReleaseFeedUrl")
            ' A missing or blank setting falls back to the default format.
            Return If(String.IsNullOrWhiteSpace(configured), DEFAULT_SOURCE_URL, configured)
        End Get
    End Property
    Private ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger())
    Public Enum NameTypes
        family_name
        given_name
    End Enum
    Public Enum GenderTypes
        male
        female
    End Enum
    ''' <summary>
    ''' Each call re-reads and splits the resource. Splitting on both CR and LF with empty entries
    ''' removed handles CRLF line ends. Gender is consulted only for given names.
    ''' </summary>
    Public Function RandomName(type As NameTypes, Optional gender As GenderTypes = GenderTypes.female) As String
        If type = NameTypes.family_name Then
            Return pelnevio.Common.Utilities.Helpers.SelectOneAtRandom(My.Resources.family_names.Split(Environment.NewLine.ToCharArray, StringSplitOptions.RemoveEmptyEntries))
        Else
            If gender = GenderTypes.male Then
                Return pelnevio.Common.Utilities.Helpers.SelectOneAtRandom(My.Resources.given_names_m.Split(Environment.NewLine.ToCharArray, StringSplitOptions.RemoveEmptyEntries))
            Else
                Return pelnevio.Common.Utilities.Helpers.SelectOneAtRandom(My.Resources.given_names_f.Split(Environment.NewLine.ToCharArray, StringSplitOptions.RemoveEmptyEntries))
            End If
        End If
    End Function
    Public Function GetReleaseURL(branch As Enumerations.Branches) As String
        Dim suffix As String = "stable"
        ' Beta maps to "beta", Development to "dev", and every other branch to "stable". The
        ' chosen suffix fills {0} in the feed format.
        If branch = Enumerations.Branches.Beta Then
            suffix = "beta"
        ElseIf branch = Enumerations.Branches.Development Then
            suffix = "dev"
        End If
        Return String.Format(SOURCE_URL, suffix)
    End Function
    ''' <summary>
    ''' Subscribes a handler that reaches the subscriber only through a WeakReference, so the event
    ''' source does not keep the subscriber alive. converter turns the generic EventHandler into the
    ''' event's own delegate type, and add and remove attach or detach it. After the subscriber is
    ''' collected, the next raise detaches the handler through the captured handlerRef, which is why
    ''' that variable is declared before the lambda is assigned to it. action gets the subscriber as
    ''' a parameter; if it captured the subscriber directly, the weak reference would not help.
    ''' </summary>
    Public Sub SetHandler(Of SubscriberClass As Class, HandlerDelegate As Class, TEventArgs As EventArgs)(converter As Func(Of EventHandler(Of TEventArgs), HandlerDelegate), add As Action(Of HandlerDelegate), remove As Action(Of HandlerDelegate), subscriber As SubscriberClass, action As Action(Of SubscriberClass, Object, TEventArgs))
        Dim weakRef As New WeakReference(subscriber)
        Dim handlerRef As HandlerDelegate = Nothing
        handlerRef = converter(Sub(sender As Object, e As TEventArgs)
                                   Dim targetObject = TryCast(weakRef.Target, SubscriberClass)
                                   If targetObject IsNot Nothing Then
                                       action(targetObject, sender, e)
                                   Else
                                       remove(handlerRef)
                                       handlerRef = Nothing
                                   End If
                               End Sub)
        add(handlerRef)
    End Sub
    Public Enum DateToDoubleResolutions
        Ticks
        Millisecond
        Second
        Minute
        Hour
        Day
    End Enum
    ''' <summary>
    ''' Returns ticks per unit, where a tick is 100 ns; Minute, for example, is 60 × 10,000,000 =
    ''' 600,000,000. Ticks and any unlisted value use 1.
    ''' </summary>
    Private Function GetDateToDoubleFactor(resolution As DateToDoubleResolutions) As Long
        Select Case resolution
            Case DateToDoubleResolutions.Millisecond
                Return 10000
            Case DateToDoubleResolutions.Second
                Return 10000000
            Case DateToDoubleResolutions.Minute
                Return 600000000
            Case DateToDoubleResolutions.Hour
                Return 36000000000
            Case DateToDoubleResolutions.Day
                Return 864000000000
            Case Else
                Return 1
        End Select
    End Function
    Public Function DateToDouble(d As Date) As Double
        ' Seconds since Date.MinValue as a fractional value, the same as the Second-resolution
        ' overload.
        Return d.Ticks / 10000000
    End Function
    Public Function DoubleToDate(d As Double) As Date
        ' CLng rounds the product to the nearest tick. A value outside Date's range makes the
        ' conversion or New Date throw.
        Return New Date(CLng(d * 10000000))
    End Function
    Public Function DateToDouble(d As Date, resolution As DateToDoubleResolutions) As Double
        ' For a date exactly two days past Date.MinValue, Day resolution gives 2.0 and Hour gives
        ' 48.0.
        Return d.Ticks / GetDateToDoubleFactor(resolution)
    End Function
    Public Function DoubleToDate(d As Double, resolution As DateToDoubleResolutions) As Date
        Return New Date(CLng(d * GetDateToDoubleFactor(resolution)))
    End Function

    ''' <summary>
    ''' Searches a resource from the given object by using a type name and a specific formatting
    ''' </summary>
    ''' <typeparam name="TResult">Expected type of the resource</typeparam>
    ''' <param name="subject">Object that represents the resource to be found</param>
    ''' <param name="resourceRetriever">Function for searching the resource</param>
    ''' <param name="prefix">Prefix of the resource name</param>
    ''' <param name="postfix">Postfix of the resource name</param>
    Public Function TryFindResourceFromType(Of TResult)(subject As Object, resourceRetriever As Func(Of Object, Object), Optional prefix As String = "", Optional postfix As String = "") As TResult
        ' A null subject or retriever returns Nothing, which is the default of TResult (zero for
        ' value types).
        If subject Is Nothing OrElse resourceRetriever Is Nothing Then
            Return Nothing
        End If
        Try
            Dim resource As TResult = Nothing
            Dim typeOfResource As Type = subject.GetType()
            ' Walks from the runtime type up through its base types until a lookup yields
            ' something. For a type B deriving from A, it tries prefix&B&postfix, then
            ' prefix&A&postfix, ending at Object.
            While resource Is Nothing AndAlso typeOfResource IsNot Nothing
                Dim resourceName As String = prefix & typeOfResource.Name & postfix
                Try
                    ' The returned Object is converted to TResult implicitly. A wrong type throws
                    ' here, is logged like a failed lookup, and the walk moves on to the base
                    ' type.
                    resource = resourceRetriever(resourceName)
                Catch ex As Exception
                    log.Error(ex, "Fehler beim Suchen der Ressource {0} ", Function() New Object() {resourceName})
                End Try
                If resource IsNot Nothing Then
                    Exit While
                End If
                typeOfResource = typeOfResource.BaseType
            End While
            Return resource
        Catch ex As Exception
            log.Error(ex, "Fehler beim Suchen der Ressource für {0} ", Function() New Object() {subject.ToString})
            Return Nothing
        End Try

    End Function
End Module
