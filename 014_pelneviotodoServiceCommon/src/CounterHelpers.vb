' Supplies ready-made count and accumulate functions for counter entries. CountIf turns a
' predicate into 1 or 0, and CountAccumulator adds these up. The category helpers fold one
' subject's categories or weighted values into a running dictionary of per-key totals. The date
' variants first reduce each date to the given resolution, so dates in the same bucket share one
' key. The dictionary helpers change the dictionary passed in and return that same instance.
Imports pelnevio.Common.Utilities

Public Class CounterHelpers
    ''' <summary>
    ''' Gives a number rather than a Boolean so it can feed CountAccumulator directly.
    ''' </summary>
    Public Shared Function CountIf(Of TSubject)(subject As TSubject, predicate As Predicate(Of TSubject)) As Double
        If predicate.Invoke(subject) Then
            Return 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' totalCount is not used, so the result is a plain running sum: values 1, 0, 1 give 2.
    ''' </summary>
    Public Shared Function CountAccumulator(newValue As Double, oldValue As Double, totalCount As Double) As Double
        Return oldValue + newValue
    End Function

    ''' <summary>
    ''' Adds +1 to each CHANGE in reference to the list of categories
    ''' </summary>
    ''' <param name="newCategories">Newcategories</param>
    ''' <param name="currentCategories">Reference to the change collection</param>
    Public Shared Function CountMultiCategoryResults(Of T)(newCategories As List(Of T), currentCategories As Dictionary(Of T, Double)) As Dictionary(Of T, Double)
        ' Repeated entries in the list each add 1: ["a", "a"] applied to an empty dictionary gives
        ' a = 2.
        For Each c As T In newCategories
            If Not currentCategories.ContainsKey(c) Then
                currentCategories(c) = 1
            Else
                currentCategories(c) = currentCategories(c) + 1
            End If

        Next

        Return currentCategories
    End Function

    ''' <summary>
    ''' Oh hey, this one sums up, not count :)
    ''' </summary>
    Public Shared Function SumUpMultiCategoryResults(Of T)(newCategories As List(Of KeyValuePair(Of T, Double)), currentCategories As Dictionary(Of T, Double)) As Dictionary(Of T, Double)
        ' A new key starts at its value, and later values add to it: ("x", 2.5) followed by ("x",
        ' 1) gives x = 3.5.
        For Each c In newCategories
            If Not currentCategories.ContainsKey(c.Key) Then
                currentCategories(c.Key) = c.Value
            Else
                currentCategories(c.Key) = currentCategories(c.Key) + c.Value
            End If

        Next

        Return currentCategories
    End Function

    Public Shared Function CountSingleCategoryResults(Of T)(newCategory As T, currentCategories As Dictionary(Of T, Double)) As Dictionary(Of T, Double)
        If Not currentCategories.ContainsKey(newCategory) Then
            currentCategories(newCategory) = 1
        Else
            currentCategories(newCategory) = currentCategories(newCategory) + 1
        End If

        Return currentCategories
    End Function


    Public Shared Function CountDateCategoryResults(newDate As Date, currentDates As Dictionary(Of Date, Double), resolution As DateResolutions) As Dictionary(Of Date, Double)
        ' Because of ReduceTo, different dates that fall in the same bucket at this resolution
        ' count as one key.
        Return CountSingleCategoryResults(newDate.ReduceTo(resolution), currentDates)
    End Function

    Public Shared Function SumUpSingleCategoryResults(Of T)(newResult As KeyValuePair(Of T, Double), currentSums As Dictionary(Of T, Double)) As Dictionary(Of T, Double)
        If Not currentSums.ContainsKey(newResult.Key) Then
            currentSums(newResult.Key) = newResult.Value
        Else
            currentSums(newResult.Key) = currentSums(newResult.Key) + newResult.Value
        End If

        Return currentSums
    End Function

    Public Shared Function SumUpDateCategoryResults(newResult As KeyValuePair(Of Date, Double), currentSums As Dictionary(Of Date, Double), resolution As DateResolutions) As Dictionary(Of Date, Double)
        Return SumUpSingleCategoryResults(New KeyValuePair(Of Date, Double)(newResult.Key.ReduceTo(resolution), newResult.Value), currentSums)
    End Function

End Class
