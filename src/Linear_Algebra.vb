' Dense matrix routines on zero-based two-dimensional Double arrays: two ways to invert a square
' matrix, matrix-matrix and matrix-vector products, and a transpose. The functions share no state
' and each builds a new result array. Both inverse routines copy the input into a working array
' and write only there. On a singular matrix they show a message box and return Nothing. The
' products raise error 9999 when inner dimensions disagree.
Imports System.Math

Public Module Linear_Algebra



#Region "MATRIX OPERATIONS"
    'Matrix inverse:  Gauss-Jordan Elimination
    Public Function MatrixInverse_GaussJordan(ByVal a As Double(,)) As Double(,)
        ' The size comes from the first dimension only, so the input is assumed square.
        Dim n As Integer = a.GetUpperBound(0) + 1
        Dim b(n - 1, n - 1) As Double
        Dim i, icol As Integer, irow As Integer, j, k, l, ll As Integer
        Dim indxc(n - 1), indxr(n - 1), ipiv(n - 1) As Integer
        Dim big, dum, pivinv As Double

        For i = 0 To n - 1
            For j = 0 To n - 1
                b(i, j) = a(i, j)
            Next
        Next
        ' ipiv(k) counts how often column k has served as pivot; 0 means it is still free.
        For j = 0 To n - 1
            ipiv(j) = 0
        Next
        ' Full pivoting: each pass picks the largest absolute entry among rows and columns not yet
        ' used as pivots.
        For i = 0 To n - 1
            big = 0.0#

            For j = 0 To n - 1
                If ipiv(j) <> 1 Then
                    For k = 0 To n - 1
                        If ipiv(k) = 0 Then
                            If Abs(b(j, k)) >= big Then
                                big = Abs(b(j, k))
                                irow = j
                                icol = k
                            End If
                        ElseIf ipiv(k) > 1 Then
                            ' A column chosen twice shows as a count above 1 and is treated as
                            ' singular.
                            MsgBox("Error:  matrix is singular")
                            GoTo EndOfSub
                        End If
                    Next
                End If
            Next
            ipiv(icol) += 1


            ' The pivot is moved onto the diagonal by a row swap. The matching column interchange
            ' is only recorded in indxr and indxc and undone after the loop.
            If irow <> icol Then
                For l = 0 To n - 1
                    dum = b(irow, l)
                    b(irow, l) = b(icol, l)
                    b(icol, l) = dum
                Next
            End If
            indxr(i) = irow
            indxc(i) = icol
            If b(icol, icol) = 0.0# Then
                MsgBox("error: matrix is singular")
                GoTo EndOfSub
            End If
            pivinv = 1.0# / b(icol, icol)
            ' Setting the pivot to 1 before scaling leaves pivinv in that slot, building the
            ' inverse in place; a pivot of 4 ends as 0.25.
            b(icol, icol) = 1.0#
            For l = 0 To n - 1
                b(icol, l) *= pivinv
            Next
            For ll = 0 To n - 1
                If ll <> icol Then
                    dum = b(ll, icol)
                    ' Zeroing this entry first means the subtraction below stores -dum*pivinv
                    ' there, filling the inverse column without a second matrix.
                    b(ll, icol) = 0.0#
                    For l = 0 To n - 1
                        b(ll, l) = b(ll, l) - b(icol, l) * dum
                    Next
                End If
            Next
        Next

        ' Row swaps made on the matrix become column swaps on its inverse, so they are replayed as
        ' column swaps in reverse order.
        For l = n - 1 To 0 Step -1
            If indxr(l) <> indxc(l) Then
                For k = 0 To n - 1
                    dum = b(k, indxr(l))
                    b(k, indxr(l)) = b(k, indxc(l))
                    b(k, indxc(l)) = dum
                Next
            End If
        Next
        ' The singular paths jump past this assignment, so the function then returns Nothing.
        MatrixInverse_GaussJordan = b
EndOfSub:
    End Function
    'Matrix inverse:  Gaussian Elimination with partial pivoting 
    Public Function MatrixInverse_GaussElimination(ByVal MatrixA As Double(,)) As Double(,)

        Dim a As Double
        Dim factor As Double
        Dim Size As Integer = MatrixA.GetUpperBound(0) + 1
        Dim Result(Size - 1, Size - 1) As Double
        ' Temp holds the augmented matrix [A | I], Size rows by 2*Size columns; the right half
        ' becomes the inverse.
        Dim Temp(Size - 1, 2 * Size - 1) As Double, CL As Integer
        Dim i, k, m, n As Integer

        For n = 0 To Size - 1
            For m = 0 To Size - 1
                Temp(m, n) = MatrixA(m, n)
            Next
        Next

        'Set the right side to the identity matrix 
        For n = 0 To Size - 1
            Temp(n, n + Size) = 1
        Next

        For k = 0 To Size - 1
            ' Partial pivoting: the row at or below k with the largest absolute value in column k.
            CL = k
            For n = k + 1 To Size - 1
                ' The strict comparison keeps the earliest row when absolute values tie.
                If Math.Abs(Temp(n, k)) > Math.Abs(Temp(CL, k)) Then CL = n
            Next n
            If CL <> k Then
                ' Columns left of k are already zero in both rows, so the swap starts at k.
                For m = k To Size * 2 - 1
                    a = Temp(k, m)
                    Temp(k, m) = Temp(CL, m)
                    Temp(CL, m) = a
                Next
            End If
            'Reduce the left side to the identity matrix 
            'Obtain "1" in upper left corner of the submatrix by dividing all values by first value of Temp(k,k) 
            a = Temp(k, k)
            ' A zero pivot after pivoting means the matrix is singular; Nothing is returned.
            If a = 0 Then
                MsgBox("error: matrix is singular")
                Exit Function
            End If
            For m = k To Size * 2 - 1
                Temp(k, m) /= a
            Next
            'Use "1" in Temp(k,k) to reduce all other values in column k to 0
            For i = 0 To Size - 1
                ' These two lines skip the pivot row by advancing i past k, or by leaving the loop
                ' when k is the last row. With Size 3 and k 1, i takes 0, then jumps from 1 to 2.
                If (i = k) And (i = Size - 1) Then Exit For
                If (i = k) And (i < Size - 1) Then i += 1
                If Temp(i, k) <> 0 Then
                    ' Temp(k, k) is 1 after the division above, so factor equals Temp(i, k).
                    factor = Temp(i, k) / Temp(k, k)
                    For n = k To Size * 2 - 1
                        Temp(i, n) -= Temp(k, n) * factor
                    Next
                End If
            Next
        Next

        'Copy the inverse matrix from the temp matrix 
        For m = 0 To Size - 1
            For n = 0 To Size - 1
                Result(m, n) = Temp(m, Size + n)
            Next
        Next


        MatrixInverse_GaussElimination = Result
    End Function

    'Matrix product of two 2D arrays
    Public Function MatrixProduct(ByVal A As Double(,), ByVal B As Double(,)) As Double(,)
        ' These are upper bounds, not lengths: A is (k+1) by (n+1), and C is (k+1) by (p+1).
        Dim k As Integer = A.GetUpperBound(0)
        Dim n As Integer = A.GetUpperBound(1)
        Dim m As Integer = B.GetUpperBound(0)
        Dim p As Integer = B.GetUpperBound(1)
        Dim C(k, p) As Double

        ' A 2x3 times a 3x4 gives a 2x4 result. Any other inner mismatch raises error 9999 before
        ' computing.
        If n <> m Then Err.Raise(9999)
        For i = 0 To k
            For j = 0 To p
                C(i, j) = 0.0#
                For w = 0 To n
                    C(i, j) = C(i, j) + A(i, w) * B(w, j)
                Next
            Next
        Next
        Return (C)
    End Function
    'Matrix product of a 2D array by a 1D array
    Public Function MatrixProduct(ByVal A As Double(,), ByVal B() As Double) As Double()
        Dim k As Integer = A.GetUpperBound(0)
        Dim n As Integer = A.GetUpperBound(1)
        Dim m As Integer = B.GetUpperBound(0)

        Dim C(k) As Double

        ' The vector's length must equal the matrix's column count; the result has one entry per
        ' row.
        If n <> m Then Err.Raise(9999)
        For i = 0 To k
            C(i) = 0.0#
            For w = 0 To n
                C(i) += A(i, w) * B(w)
            Next
        Next

        Return (C)
    End Function

    'Transpose matrix
    Public Function TransposeMatrix(ByVal A As Double(,)) As Double(,)
        Dim m As Integer = A.GetUpperBound(0)
        Dim n As Integer = A.GetUpperBound(1)

        ' Dimensions are swapped, so a 2x3 input yields a 3x2 result.
        Dim B(n, m) As Double
        For i = 0 To m
            For j = 0 To n
                B(j, i) = A(i, j)
            Next
        Next

        Return (B)
    End Function
#End Region

End Module
