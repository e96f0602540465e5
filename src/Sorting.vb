Public Module Sorting
    ''' <summary>
    ''' Compares each position with every later one and swaps both arrays together, so each outer
    ''' pass leaves the smallest remaining key in place. The order of equal keys is not kept.
    ''' </summary>
    Public Sub ParallelBubbleSort(ByRef Array As Integer(), ByRef ArrayToSortBy As Integer())
        'DESCRIPTION: Parallel bubble sort of an array

        'Perform parallel buble sort
        Dim intUBound As Integer = Array.GetUpperBound(0)
        Dim intUBound2 As Integer = ArrayToSortBy.GetUpperBound(0)
        'Check
        If intUBound <> intUBound2 Then
            ' Arrays with different upper bounds raise error 9999 before anything is swapped.
            Err.Raise(9999)
        End If
        'Main routine
        Dim outterloop As Integer
        Dim i As Integer
        For outterloop = 0 To intUBound2
            For i = outterloop + 1 To intUBound2
                If ArrayToSortBy(outterloop) > ArrayToSortBy(i) Then
                    SwapIntegers(Array(outterloop), Array(i))
                    SwapIntegers(ArrayToSortBy(outterloop), ArrayToSortBy(i))
                End If
            Next
        Next
    End Sub
    Public Sub ParallelBubbleSort(ByRef Array As Integer(), ByRef ArrayToSortBy As Double(), Optional ByVal strDirection As String = "ASCENDING")
        'DESCRIPTION: Parallel bubble sort of an array
        'PROCEDURES USED: SwapIntegers, SwapDoubles

        'Perform parallel bubble sort
        Dim intUBound As Integer = Array.GetUpperBound(0)
        Dim intUBound2 As Integer = ArrayToSortBy.GetUpperBound(0)
        'Check
        If intUBound <> intUBound2 Then
            Err.Raise(9999)
        End If

        Dim intOutterLoop As Integer
        Dim intI As Integer
        For intOutterLoop = 0 To intUBound2
            For intI = intOutterLoop + 1 To intUBound2
                ' Only "ASCENDING" and "DESCENDING" lead to swaps. Any other direction leaves both
                ' arrays as they are.
                If strDirection = "ASCENDING" Then
                    If ArrayToSortBy(intOutterLoop) > ArrayToSortBy(intI) Then
                        SwapIntegers(Array(intOutterLoop), Array(intI))
                        Call SwapDoubles(ArrayToSortBy(intOutterLoop), ArrayToSortBy(intI))
                    End If
                End If
                If strDirection = "DESCENDING" Then
                    If ArrayToSortBy(intOutterLoop) < ArrayToSortBy(intI) Then
                        SwapIntegers(Array(intOutterLoop), Array(intI))
                        Call SwapDoubles(ArrayToSortBy(intOutterLoop), ArrayToSortBy(intI))
                    End If
                End If
            Next
        Next
    End Sub
    Public Sub ParallelBubbleSort(ByRef Array As String(), ByRef ArrayToSortBy As String())
        'DESCRIPTION: Parallel bubble sort of an array

        'Perform parallel buble sort
        Dim intUBound As Integer = Array.GetUpperBound(0)
        Dim intUBound2 As Integer = ArrayToSortBy.GetUpperBound(0)
        'Check
        If intUBound <> intUBound2 Then
            Err.Raise(9999)
        End If
        'Main routine
        Dim outterloop As Integer
        Dim i As Integer
        For outterloop = 0 To intUBound2
            For i = outterloop + 1 To intUBound2
                If ArrayToSortBy(outterloop) > ArrayToSortBy(i) Then
                    SwapStrings(Array(outterloop), Array(i))
                    SwapStrings(ArrayToSortBy(outterloop), ArrayToSortBy(i))
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' The parameters must stay ByRef, or the swap would be lost on return.
    ''' </summary>
    Public Sub SwapDoubles(ByRef n1 As Double, ByRef n2 As Double)
        'DESCRIPTION: Switches the positions of two numbers
        Dim nt As Double

        'Swap method 1
        nt = n1
        n1 = n2
        n2 = nt
    End Sub
    Public Sub SwapStrings(ByRef str1 As String, ByRef str2 As String)
        'DESCRIPTION: Switches the positions of two strings
        Dim nt As String

        'Swap method 1
        nt = str1
        str1 = str2
        str2 = nt
    End Sub
    ''' <summary>
    ''' Returns a permutation of indexes, not values; Keys is only read. For Keys {3, 1, 2}
    ''' ascending, the result is {1, 2, 0}. Equal keys can come out in any relative order.
    ''' </summary>
    Public Function HeapSortIndex(ByVal Keys As Double(), ByVal blnDescending As Boolean) As Integer()
        'DESCRIPTION: Sorts an array of values ("keys") and returns and integer array which can be used to find the index of the ordered array. This process is known as heapsort, and involves heap ordering the "keys". This procedure works particularly faster on pre-sorted data.
        'PROCEDURES USED: SwapIntegers, Heapify
        'NOTES: 1) Note that the key array is not changed
        '       2) Sorts thousands of values (100,000) in a second 
        Dim intCount As Integer = Keys.Length
        ' An empty Keys gives an empty result.
        Dim intUBound As Integer = intCount - 1
        Dim HS(intUBound) As Integer

        Dim n As Integer
        Dim HS2() As Integer
        Dim i As Integer 'loop index

        'Setup original index values: 0, 1, 2, 3, ....
        For i = 0 To intUBound
            HS(i) = i
        Next

        'Begin main heap sort
        For i = (intCount \ 2) - 1 To 0 Step -1 'calculate index of last parent node. In .NET round values instead of truncing (that's why the integer division works better than most people think!)
            ' Ascending keeps the largest key on top, and each pass moves it to the end.
            ' Descending keeps the smallest on top, which gives a descending result.
            Heapify(Keys, HS, i, intCount, blnDescending) 'create heap (parents are larger than children for every branch)
        Next i

        ' Each pass moves the top key to position n and shrinks the heap to n items, so positions
        ' from n onward are final.
        For n = intCount - 1 To 1 Step -1 'loop swaps top node with rightmost leaf, ignore HS(0) as this is automatically swapped by the n = 1 loop
            SwapIntegers(HS(0), HS(n))     'swap nodes
            Heapify(Keys, HS, 0, n, blnDescending) 'reheapify
        Next

        'Descending section
        If blnDescending Then
            ReDim HS2(intUBound)
            For i = 0 To intUBound
                HS2(i) = intCount - 1 - HS(i)
            Next
        End If

        'Return function
        Return HS
    End Function
    Public Function HeapSortIndex(ByVal Keys As Integer(), ByVal blnDescending As Boolean) As Integer()
        'DESCRIPTION: Sorts an array of values ("keys") and returns and integer array which can be used to find the index of the ordered array. This process is known as heapsort, and involves heap ordering the "keys". This procedure works particularly faster on pre-sorted data.
        'PROCEDURES USED: SwapIntegers, Heapify
        'NOTES: 1) Note that the key array is not changed
        '       2) Sorts thousands of values (100,000) in a second 
        Dim intCount As Integer = Keys.Length
        Dim intUBound As Integer = intCount - 1
        Dim HS(intUBound) As Integer

        Dim n As Integer
        Dim HS2() As Integer
        Dim i As Integer 'loop index

        'Setup original index values: 0, 1, 2, 3, ....
        For i = 0 To intUBound
            HS(i) = i
        Next

        'Begin main heap sort
        For i = (intCount \ 2) - 1 To 0 Step -1 'calculate index of last parent node. In .NET round values instead of truncing (that's why the integer division works better than most people think!)
            Heapify(Keys, HS, i, intCount, blnDescending) 'create heap (parents are larger than children for every branch)
        Next i

        For n = intCount - 1 To 1 Step -1 'loop swaps top node with rightmost leaf, ignore HS(0) as this is automatically swapped by the n = 1 loop
            SwapIntegers(HS(0), HS(n))     'swap nodes
            Heapify(Keys, HS, 0, n, blnDescending) 'reheapify
        Next

        'Descending section
        If blnDescending Then
            ReDim HS2(intUBound)
            For i = 0 To intUBound
                HS2(i) = intCount - 1 - HS(i)
            Next
        End If

        'Return function
        Return HS
    End Function
    ''' <summary>
    ''' Only Index is reordered, and only its first n entries. Arrays are reference types, so the
    ''' caller sees the changes even though Index is passed ByVal.
    ''' </summary>
    Private Sub Heapify(ByVal Keys As Double(), ByVal Index As Integer(), ByVal i As Integer, ByVal n As Long, ByVal blnDescending As Boolean)
        'DESCRIPTION: Support procedure for HeapSortIndex
        Dim intLoopThreshold As Integer = CInt(n \ 2)

        Dim intArrayIndex As Integer
        ' The loop runs only while i has a left child. With n items the last parent is n \ 2 - 1,
        ' e.g. 2 for n = 7.
        Do While i < intLoopThreshold  'enter heap
            intArrayIndex = (2 * i) + 1 'index of the left child

            'Check for branch
            If intArrayIndex + 1 < n Then
                If Not blnDescending Then
                    If Keys(Index(intArrayIndex)) < Keys(Index(intArrayIndex + 1)) Then intArrayIndex = intArrayIndex + 1
                End If
                If blnDescending Then
                    If Keys(Index(intArrayIndex)) > Keys(Index(intArrayIndex + 1)) Then intArrayIndex = intArrayIndex + 1
                End If
            End If

            'Check for parent larger branches
            If Not blnDescending Then
                If Keys(Index(i)) >= Keys(Index(intArrayIndex)) Then Exit Sub 'heap found, stop here
            End If
            If blnDescending Then
                If Keys(Index(i)) <= Keys(Index(intArrayIndex)) Then Exit Sub 'heap found, stop here
            End If


            'Swap nodes
            SwapIntegers(Index(i), Index(intArrayIndex))

            'Move down one level
            i = intArrayIndex
        Loop
    End Sub
    Private Sub Heapify(ByVal Keys As Integer(), ByVal Index As Integer(), ByVal i As Integer, ByVal n As Long, ByVal blnDescending As Boolean)
        'DESCRIPTION: Support procedure for HeapSortIndex
        Dim intLoopThreshold As Integer = CInt(n \ 2)

        Dim intArrayIndex As Integer
        Do While i < intLoopThreshold  'enter heap
            intArrayIndex = (2 * i) + 1 'index of the left child

            'Check for branch
            If intArrayIndex + 1 < n Then
                If Not blnDescending Then
                    If Keys(Index(intArrayIndex)) < Keys(Index(intArrayIndex + 1)) Then intArrayIndex = intArrayIndex + 1
                End If
                If blnDescending Then
                    If Keys(Index(intArrayIndex)) > Keys(Index(intArrayIndex + 1)) Then intArrayIndex = intArrayIndex + 1
                End If
            End If

            'Check for parent larger branches
            If Not blnDescending Then
                If Keys(Index(i)) >= Keys(Index(intArrayIndex)) Then Exit Sub 'heap found, stop here
            End If
            If blnDescending Then
                If Keys(Index(i)) <= Keys(Index(intArrayIndex)) Then Exit Sub 'heap found, stop here
            End If


            'Swap nodes
            SwapIntegers(Index(i), Index(intArrayIndex))

            'Move down one level
            i = intArrayIndex
        Loop
    End Sub
    Public Sub SwapIntegers(ByRef n1 As Integer, ByRef n2 As Integer)
        'DESCRIPTION: Switches the positions of two numbers
        Dim nt As Integer

        'Swap method 1
        nt = n1
        n1 = n2
        n2 = nt
    End Sub
    Public Function Max3(ByVal x1 As Double, ByVal x2 As Double, ByVal x3 As Double) As Double
        'DESCRIPTION: Returns the maximum of three values

        If x1 = x2 Then Return Maximum(x1, x3)
        If x1 = x3 Then Return Maximum(x1, x2)
        If x2 = x3 Then Return Maximum(x1, x2)
        If x1 > x2 Then
            If x1 > x3 Then
                Return x1
            Else 'x3 > x1
                Return x3
            End If
        Else 'x1 < x2
            If x2 > x3 Then
                Return x2
            Else
                Return x3
            End If
        End If
    End Function
    Public Sub NextCombination(ByRef C As Integer(), ByVal N As Integer, ByVal k As Integer)
        'DESCRIPTION: Generates the combination k from N in index of C array.
        'NOTES: 1) C() = -1 indicates that all combinations have been generated
        '       2) k = N, requires calling procedure reset all C() to -1
        '       3) k MUST be > 0; k = 0 terminates routine
        '       4) First call requires C() = -1 (i.e. setup first call with Fill procedure)

        'Setup first call or last combination
        If k = 0 Then Exit Sub 'Terminates the routine
        ' The first call fills 0 .. k - 1 and returns that as the first combination, so callers
        ' must read C before calling again.
        If C(0) = -1 Then 'First call
            Dim j As Integer
            For j = 0 To k - 1
                C(j) = j
            Next
            Exit Sub
        End If

        'SPECIAL CASE: K = 1
        If k = 1 Then
            ' For k = 1 the single index counts up to N - 1, then signals the end with -1.
            If C(0) < N - 1 Then
                C(0) += 1
                Exit Sub
            End If
            If C(0) = N - 1 Then
                C(0) = -1
                Exit Sub
            End If
        End If

        Dim i As Integer
        For i = k - 1 To -1 Step -1
            ' Every slot is at its limit, as in {2, 3, 4} for N = 5, k = 3, so the last
            ' combination has been passed and the array is set to -1 to signal the end.
            If i = -1 Then
                FillArray(C, -1) 'resets array
                Exit Sub
            End If 'resets list
            ' Slot i can hold at most N - k + i, which leaves room for the larger values after it.
            ' The loop finds the rightmost slot still below its limit. For N = 5, k = 3, {0, 3, 4}
            ' stops at i = 0 and becomes {1, 2, 3}.
            If C(i) < N - k + i Then
                Exit For
            End If
        Next
        C(i) += 1
        For j As Integer = (i + 1) To k - 1
            C(j) = C(j - 1) + 1
        Next
    End Sub
    ''' <summary>
    ''' CList is a 0/1 mask of length N holding exactly k ones. It is replaced by the mask of the
    ''' next combination.
    ''' </summary>
    Public Sub NextCombination_List(ByRef CList As Integer(), ByVal k As Integer)
        'DESCRIPTION: Selects the next 'k' in 'N' combinations. Returns an integer array of the positions of the combination in the CList
        'PROCEDURES USED: ArrayProcedures.Arrays_Sum(), Sorting.NextCombination

        'Get list properties info
        Dim N As Integer = CList.Length
        Dim Temp(k - 1) As Integer

        'Setup first element, convert CList() into Integer array
        Dim n_k As Integer 'value
        Dim i As Integer
        ' An all-zero mask starts the sequence. Otherwise the positions of the ones are collected
        ' in increasing order, which NextCombination requires.
        If Arrays_Sum(CList) = 0 Then 'reset all values to -1
            For i = 0 To k - 1
                Temp(i) = -1
            Next
        Else
            n_k = 0 'zero value in array
            For i = 0 To N - 1
                If CList(i) = 1 Then
                    n_k += 1
                    Temp(n_k - 1) = i
                End If
            Next
        End If
        NextCombination(Temp, N, k)

        'Repopulate original CList() array
        ReDim CList(N - 1)
        ' After the last combination Temp is -1, so CList stays all zero and the next call starts again.
        If Temp(0) = -1 Then Exit Sub
        For i = 0 To k - 1
            n_k = Temp(i)
            CList(n_k) = 1
        Next
    End Sub
End Module
