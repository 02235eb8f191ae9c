Module UtilityFunctions

    '''<summary>
    ''' Removes all the duplicate data from the given distance array
    '''</summary>
    '''<param name="Data"> The data to be cleaned up</param>
    '''<remarks>
    ''' The array argument is a reference to the target variable
    ''' Thus,the original variable is modified
    '''</remarks>
    Public Sub RemoveDuplicates(ByRef Data() As Double)

        Dim CleanedData(UBound(Data)) As Double
        Dim i As Integer, j As Integer

        CleanedData(0) = Data(0)
        j = 0
        For i = 1 To UBound(Data)

            ' Each value is compared only with the last kept value, so only adjacent repeats go.
            ' {0,0,2,2,3} becomes {0,2,3}, but {1,2,1} stays unchanged.
            If CleanedData(j) <> Data(i) Then
                j += 1
                CleanedData(j) = Data(i)
            End If
        Next
        ReDim Preserve CleanedData(j)
        ' The caller's array is replaced by the shorter copy.
        Data = CleanedData
    End Sub

    ''' <summary>
    ''' Appends Value to the end of List; an empty list is one declared with upper bound -1.
    ''' </summary>
    Public Sub PushStringArray(ByRef List() As String, ByVal Value As String)
        ReDim Preserve List(UBound(List) + 1)
        List(UBound(List)) = Value
    End Sub

    Public Sub PushDoubleArray(ByRef List() As Double, ByVal Value As Double)
        ReDim Preserve List(UBound(List) + 1)
        List(UBound(List)) = Value
    End Sub

    Public Sub PushIntegerArray(ByRef List() As Integer, ByVal Value As Integer)
        ReDim Preserve List(UBound(List) + 1)
        List(UBound(List)) = Value
    End Sub

    ''' <summary>
    ''' The number of elements, so List(CurrentDListIndex(List) - 1) is the last one.
    ''' </summary>
    Public Function CurrentDListIndex(ByVal List() As Double) As Integer
        Return UBound(List) + 1
    End Function

    Public Function IsValidDList(ByVal List() As Double) As Boolean
        Return List IsNot Nothing AndAlso List.Length > 0
    End Function

    Public Function IsValidSList(ByVal List() As String) As Boolean
        Return List IsNot Nothing AndAlso List.Length > 0
    End Function

End Module
