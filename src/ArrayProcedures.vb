' Provides general array helpers: removing one element by shifting later ones down, listing
' distinct integers, finding strings by prefix, summing, taking maxima, building index sequences,
' and filling arrays of one to four dimensions with a single value. Each routine works only on the
' array it is given and keeps no state between calls. The removal routines take the array ByRef so
' that the shrunken array replaces the caller's variable.
Option Strict On
Option Explicit On

Public Module ArrayProcedures

    ''' <summary>
    ''' Moves every element after index k down one place, then drops the last slot with ReDim
    ''' Preserve. For example, x = {a,b,c,d} with k = 1 becomes {a,c,d}, and a one-element array
    ''' becomes empty.
    ''' </summary>
    Public Sub RemoveStringFromArray(ByRef x() As String, ByVal k As Integer)
        Dim i As Integer
        Dim L As Integer

        L = x.Length
        For i = k To L - 2
            x(i) = x(i + 1)
        Next i
        ReDim Preserve x(L - 2)
    End Sub

    ''' <summary>
    ''' Same shift-and-shrink as RemoveStringFromArray, for Double arrays.
    ''' </summary>
    Public Sub RemoveDoubleFromArray(ByRef x() As Double, ByVal k As Integer)
        Dim i As Integer
        Dim L As Integer

        L = x.Length
        For i = k To L - 2
            x(i) = x(i + 1)
        Next i
        ReDim Preserve x(L - 2)
    End Sub

    ''' <summary>
    ''' Same shift-and-shrink as RemoveStringFromArray, for Integer arrays.
    ''' </summary>
    Public Sub RemoveIntegerFromArray(ByRef x() As Integer, ByVal k As Integer)
        Dim i As Integer
        Dim L As Integer

        L = x.Length
        For i = k To L - 2
            x(i) = x(i + 1)
        Next i
        ReDim Preserve x(L - 2)
    End Sub

    ''' <summary>
    ''' Returns the distinct values of a in first-seen order. b collects each value not already
    ''' among its first k entries and is then cut to length k, so {3,1,3,2} gives {3,1,2}. The check
    ''' is quadratic in the array length, and an empty input gives an empty result.
    ''' </summary>
    Public Function IntegersInArray(ByVal a() As Integer) As Integer()
        Dim L As Integer
        Dim b() As Integer
        Dim i As Integer, DoneThis As Boolean
        Dim j As Integer
        Dim k As Integer

        L = UBound(a) + 1
        ReDim b(L - 1)
        For i = 0 To L - 1
            DoneThis = False
            For j = 0 To k - 1
                If a(i) = b(j) Then DoneThis = True : Exit For
            Next j
            If Not DoneThis Then k += 1 : b(k - 1) = a(i)
        Next i
        ReDim Preserve b(k - 1)
        IntegersInArray = b
    End Function

    Public Function Arrays_IndexOfStringBeginningWithString(ByVal StringArray() As String, ByVal StringToFind As String) As Integer
        ' Retorna o Índice na dimnsão 1 de StringArray para um string que começa com StringToFind
        ' Ex.: StringArray = "101 Spp_x Species A,Spp_y Species B,"
        '.   StringToFind = "101 Spp_x".
        Dim i As Integer
        Dim j As String
        Dim k As Integer

        ' k is read after StringToFind goes through Strings_StringWithoutJunk, so the prefix
        ' length compared is the length of the stripped text.
        StringToFind = Strings_StringWithoutJunk(StringToFind, "SPACE", "TAB", "", "", "", "")
        k = StringToFind.Length
        ' An empty prefix would match the first element, since Left(j, 0) is empty, so it returns
        ' -1 at once.
        If StringToFind = "" Then
            Arrays_IndexOfStringBeginningWithString = -1
            Exit Function
        End If
        For i = 0 To StringArray.Length - 1
            j = Strings_StringWithoutJunk(StringArray(i), "SPACE", "TAB", "", "", "", "")
            ' Each candidate is stripped the same way before the comparison, and the first match
            ' wins.
            If Left(j, k) = StringToFind Then
                Arrays_IndexOfStringBeginningWithString = i
                Exit Function
            End If
        Next i
        Arrays_IndexOfStringBeginningWithString = -1
    End Function

    Public Function Arrays_Sum(ByRef x() As Double) As Double
        Dim n As Double
        Dim t As Double

        For Each n In x
            t += n
        Next n
        Return t
    End Function

    Public Function Arrays_Sum(ByRef x(,) As Double) As Double
        Dim n As Double
        Dim t As Double

        ' For Each walks every element of the 2D array, so the result is the grand total.
        For Each n In x
            t += n
        Next n
        Return t
    End Function

    Public Function Arrays_Sum(ByRef x() As Integer) As Integer
        Dim n As Integer
        Dim t As Integer

        For Each n In x
            t += n
        Next n
        Arrays_Sum = t
    End Function

    Public Function Arrays_StringFromArrayBeginningWith(ByRef StringArray() As String, ByVal StringToFind As String) As String
        Dim i As Integer
        Dim j As Integer

        j = Len(StringToFind)
        ' The loop starts at index 1, so StringArray(0) is never compared, and the text is
        ' compared without stripping. When nothing matches, it returns the string "-1".
        For i = 1 To UBound(StringArray)
            If Left(StringArray(i), j) = StringToFind Then
                Arrays_StringFromArrayBeginningWith = StringArray(i)
                Exit Function
            End If
        Next i
        Arrays_StringFromArrayBeginningWith = CStr(-1)
    End Function

    Public Function MaxArray(ByRef x() As Integer) As Integer
        Dim MaxNow As Integer
        Dim i As Integer

        ' Because the search starts from Integer.MinValue, an empty array returns
        ' Integer.MinValue.
        MaxNow = Integer.MinValue
        For Each i In x
            If i > MaxNow Then MaxNow = i
        Next i
        MaxArray = MaxNow
    End Function

    Public Function MaxArrayDouble(ByRef x() As Double) As Double
        Dim MaxNow As Double
        Dim i As Double

        ' Double.MinValue is the most negative finite Double and is returned for an empty array.
        ' NaN elements never replace the maximum, because comparisons with NaN are false.
        MaxNow = Double.MinValue
        For Each i In x
            If i > MaxNow Then MaxNow = i
        Next i
        MaxArrayDouble = MaxNow
    End Function

    ''' <summary>
    ''' Returns {0, 1, ..., n-1}: n = 3 gives {0,1,2}, and n = 0 gives an empty array.
    ''' </summary>
    Public Function IndexedArray(ByVal n As Integer) As Integer()
        Dim x() As Integer
        Dim i As Integer

        ReDim x(n - 1)
        For i = 0 To n - 1
            x(i) = i
        Next i
        IndexedArray = x
    End Function

    Sub FillArray(ByRef A() As Integer, ByVal value As Integer)
        Dim i As Integer
        For i = 0 To UBound(A)
            A(i) = value
        Next i
    End Sub

    Sub FillArray(ByRef A(,) As Integer, ByVal value As Integer)
        Dim i As Integer
        Dim j As Integer
        ' UBound numbers dimensions from 1, so these loops cover every row and column.
        For i = 0 To UBound(A, 1)
            For j = 0 To UBound(A, 2)
                A(i, j) = value
            Next j
        Next i
    End Sub

    ''' <summary>
    ''' The Integer value widens to Double on assignment. A call with a Double array and an Integer
    ''' argument resolves to this overload.
    ''' </summary>
    Sub FillArray(ByRef A() As Double, ByVal value As Integer)
        Dim i As Integer
        For i = 0 To UBound(A)
            A(i) = value
        Next i
    End Sub

    Sub FillArray(ByRef A() As Double, ByVal value As Double)
        '  Atribui o mesmo valor para todos os elementos de um array
        Dim i As Integer
        For i = 0 To UBound(A)
            A(i) = value
        Next i
    End Sub

    Sub FillArray(ByRef A(,,) As Integer, ByVal value As Integer)
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        For i = 0 To UBound(A, 1)
            For j = 0 To UBound(A, 2)
                For k = 0 To UBound(A, 3)
                    A(i, j, k) = value
                Next k
            Next j
        Next i
    End Sub

    Sub FillArray(ByRef A(,,) As Double, ByVal value As Double)
        '  Atribui o mesmo valor para todos os elementos de um array 3D
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        For i = 0 To UBound(A, 1)
            For j = 0 To UBound(A, 2)
                For k = 0 To UBound(A, 3)
                    A(i, j, k) = value
                Next k
            Next j
        Next i
    End Sub

	Sub FillArray(ByRef A(,,,) As Integer, ByVal value As Integer)
		Dim i As Integer
		Dim j As Integer
		Dim k As Integer
		Dim l As Integer
		' Same nesting extended to four dimensions, with each index running from 0 to that
		' dimension's own upper bound.
		For i = 0 To UBound(A, 1)
			For j = 0 To UBound(A, 2)
				For k = 0 To UBound(A, 3)
					For l = 0 To UBound(A, 4)
						A(i, j, k, l) = value
					Next l
				Next k
			Next j
		Next i
	End Sub

	Sub FillArray(ByRef A(,,,) As Double, ByVal value As Double)
		'  Fill all elements of a 4D array with the same value
		Dim i As Integer
		Dim j As Integer
		Dim k As Integer
		Dim l As Integer
		For i = 0 To UBound(A, 1)
			For j = 0 To UBound(A, 2)
				For k = 0 To UBound(A, 3)
					For l = 0 To UBound(A, 4)
						A(i, j, k, l) = value
					Next l
				Next k
			Next j
		Next i
	End Sub

End Module
