Imports System.Text

Public Class UnrootedTree
    'object to hold an unrooted tree
    'generates nj tree using given distance matrix, and
    'upgma tree using given distance matrix

    'to create the object, first load the appropriate data
    'using UseDataFromArrays or ReadDistanceMatrixFromFile

    'to make the tree select the appropiate method
    'MakeTreeNJ or MakeTreeUPGMA

    'to write the tree to disk for viewing in treeview choose
    'MakeTreeViewFile

    Dim mTitle As String
    Public ReadOnly Property Title() As String
        Get
            Return mTitle
        End Get
    End Property

    Private mNSamples As Integer
    Private mSampleIDs() As String
    Public ReadOnly Property NComparisons() As Integer
        Get
            ' There are n(n - 1)/2 distinct pairs, for example 10 for 5 samples. The product is
            ' always even, so converting back to Integer loses nothing.
            Return mNSamples * (mNSamples - 1) / 2
        End Get
    End Property
    Private mDObs(,) As Double 'observed distances (2 * physical distance)

    Public blnTreeMade As Boolean
    Private X(,,) As Integer 'design matrix
    'X(i, j, k) = 1 if branch k lies on the path between samples i and j
    Private mNBranches As Integer
    ''' <summary>
    ''' Indexed like the third dimension of X and filled in join order: two per join, then one for
    ''' the final pair.
    ''' </summary>
    Private BranchLengths() As Double 'actually 2 * physical branch length, this is when estimating the tree from distances
    Private strNexus As String

    ''' <summary>
    ''' The sample count comes from IDs.Length, so D must be at least that size in both dimensions.
    ''' The matrix is copied as given, but the tree methods read only the upper triangle and mirror
    ''' it.
    ''' </summary>
    Public Sub UseDataFromArrays(ByRef IDs() As String, ByRef D(,) As Double)
        Dim i As Integer
        Dim J As Integer
        Dim NSamples As Integer
        'D is the distance matric, already calculated, ID is the
        'IDs for the samples

        NSamples = IDs.Length
        mNSamples = NSamples
        ' A tree made from earlier data no longer fits.
        blnTreeMade = False
        ReDim mDObs(NSamples - 1, NSamples - 1)

        ReDim mSampleIDs(NSamples - 1)
        For i = 0 To NSamples - 1
            mSampleIDs(i) = IDs(i)
        Next i

        For i = 0 To NSamples - 1
            For J = 0 To NSamples - 1
                mDObs(i, J) = D(i, J)
            Next J
        Next i

    End Sub
    ''' <summary>
    ''' A fixed five-sample matrix with both triangles set and a zero diagonal; mTitle is left
    ''' unchanged.
    ''' </summary>
    Public Sub ReadExampleDataSwofford()
        blnTreeMade = False
        ReDim mSampleIDs(4)
        ReDim mDObs(4, 4)
        mNSamples = 5
        mSampleIDs(0) = "Bsu"
        mSampleIDs(1) = "Bst"
        mSampleIDs(2) = "Lvi"
        mSampleIDs(3) = "Amo"
        mSampleIDs(4) = "Mlu"
        mDObs(0, 1) = 0.1715
        mDObs(1, 0) = 0.1715
        mDObs(0, 2) = 0.2147
        mDObs(2, 0) = 0.2147
        mDObs(0, 3) = 0.3091
        mDObs(3, 0) = 0.3091
        mDObs(0, 4) = 0.2326
        mDObs(4, 0) = 0.2326
        mDObs(1, 2) = 0.2991
        mDObs(2, 1) = 0.2991
        mDObs(1, 3) = 0.3399
        mDObs(3, 1) = 0.3399
        mDObs(1, 4) = 0.2058
        mDObs(4, 1) = 0.2058
        mDObs(2, 3) = 0.2795
        mDObs(3, 2) = 0.2795
        mDObs(2, 4) = 0.3943
        mDObs(4, 2) = 0.3943
        mDObs(3, 4) = 0.4289
        mDObs(4, 3) = 0.4289
    End Sub

    ''' <summary>
    ''' The fitted distance between i and j is the sum of BranchLengths over branches with X(i, j,
    ''' k) = 1. Only the upper triangle (J &gt; i) is filled; the diagonal and lower triangle stay
    ''' 0.
    ''' </summary>
    Public Function FittedDistances() As Double(,)
        Dim D(,) As Double
        Dim i As Integer
        Dim J As Integer
        Dim k As Integer
        ReDim D(mNSamples - 1, mNSamples - 1)
        'use current set of values for branch lengths (whether computed or not)
        'return fitted distance matric

        For i = 0 To mNSamples - 1
            For J = i + 1 To mNSamples - 1
                For k = 0 To mNBranches - 1
                    If X(i, J, k) = 1 Then
                        D(i, J) = D(i, J) + BranchLengths(k)
                    End If
                Next k
            Next J
        Next i
        Return D
    End Function
    Public Function ObsVsFittedDistances_ToString() As String
        'returns a structured table of observed vs fitted distances
        Dim i As Integer, strTemp As String
        Dim J As Integer, MaxIDLength As Integer
        Dim D(,) As Double, dblTemp As Double

        ' Needs a tree from MakeTreeNJ or MakeTreeUPGMA, because the fitted distances come from X
        ' and BranchLengths.
        If Not blnTreeMade Then Err.Raise(9999)

        D = FittedDistances() ' the fitted distances
        'D(i,j) is the fitted distance between samples i and j
        dblTemp = ProportionVariationExplained

        'find max sample length for formatting output
        For i = 0 To mNSamples - 1
            If mSampleIDs(i).Length > MaxIDLength Then MaxIDLength = mSampleIDs(i).Length
        Next i

        strTemp = Space(MaxIDLength) & vbTab & Space(MaxIDLength) & vbTab & "Obs D" & vbTab & "Fitted D" & vbCrLf

        For i = 0 To mNSamples - 1
            For J = i + 1 To mNSamples - 1
                strTemp = strTemp & mSampleIDs(i).PadRight(MaxIDLength) & vbTab & _
                mSampleIDs(J).PadRight(MaxIDLength) & vbTab
                strTemp = strTemp & Format(mDObs(i, J), "0.0000") & vbTab & Format(D(i, J), "0.0000")
                strTemp &= vbCrLf
            Next J
        Next i

        'add the proportion variation explained
        strTemp = strTemp & vbCrLf & vbCrLf
        ' Shown as a percentage to one decimal, so 0.9234 becomes 92.3.
        strTemp = strTemp & "Proportion variation explained = " & Format(dblTemp * 100, "0.0") & "%"

        ObsVsFittedDistances_ToString = strTemp
    End Function
    Public Sub MakeTreeNJ()
        Dim blnSampleNotPaired(), oldrow As Integer, oldcol As Integer
        Dim i As Integer, J As Integer
        Dim k As Integer, minrow As Integer, mincol As Integer
        Dim BranchLength1 As Double, BranchLength2 As Double
        Dim sum_d_i() As Double
        Dim Dist_temp(,) As Double, jn_distance As Double
        Dim minQ As Double
        Dim strDescendent() As String, IntTempArray() As Integer
        Dim k2 As Integer
        Dim OldRow_kCol()() As Integer, j2 As Integer
        Dim ancestorindex As Integer, ancestorindex2 As Integer

        Dim Dist_temp2(,) As Double 'rate corrected distances for the current circuit

        Dim Nrow1 As Integer, Ncol1 As Integer
        Dim Ncol2 As Integer

        ReDim Dist_temp(mNSamples - 1, mNSamples - 1)
        ReDim blnSampleNotPaired(mNSamples - 1)
        ReDim OldRow_kCol(mNSamples - 1)
        ' An unrooted binary tree on n tips has 2n - 3 branches: two per join over n - 2 joins,
        ' plus one for the final pair. For 5 samples that is 7 branches, indices 0 to 6, with the
        ' last at Cnt = 6.
        mNBranches = mNSamples * 2 - 3
        ReDim BranchLengths(mNBranches - 1)
        ReDim X(mNSamples - 1, mNSamples - 1, mNBranches - 1)

        'initialize array that holds non-paired samples
        'set value pos => not paired
        For i = 0 To mNSamples - 1
            blnSampleNotPaired(i) = 1
            ' OldRow_kCol(j) lists the original sample indices under active node j, and each
            ' starts as the sample itself.
            OldRow_kCol(i) = New Integer() {i}
        Next i

        'initialize distance array
        For i = 0 To mNSamples - 1
            For J = i + 1 To mNSamples - 1

                Dist_temp(i, J) = mDObs(i, J)
                Dist_temp(J, i) = mDObs(i, J)

            Next J
        Next i
        'dist_temp holds the current nsample * nsamples distance matrix
        'dist_temp must be NSample * NSample indexed from 0 to NSample - 1

        ReDim strDescendent(mNSamples - 1)
        'in the Newick format of the tree when two samples are joined they
        'are given a pair of branches here then tree runs like
        '(Bsu:d,amo:d)
        For J = 0 To mNSamples - 1
            ' Tip labels are sample indices as text. The TRANSLATE table written by
            ' MakeTreeViewFile maps the same numbers back to sample IDs.
            strDescendent(J) = CStr(J)
        Next J 'initialize individual descendents to their own names
        'BranchLengths() holds the limb length

        Dim Cnt As Integer
        'Cnt is the index in BranchLengths of the next branch to be added
        Cnt = 0

        Nrow1 = mNSamples
        ' Each pass replaces two active nodes with one, so after n - 2 passes exactly two remain.
        ' With two samples the body never runs and the single branch is their distance.
        For k = 0 To mNSamples - 3
            'calculate S_i for all names i
            'use dist_temp to hold D(i,j)
            ReDim sum_d_i(Nrow1 - 1)
            For i = 0 To Nrow1 - 1
                ' The diagonal must stay zero because S_i sums the whole row, including d(i,i). A
                ' new node's diagonal stays zero because the new-node loop never writes that cell.
                If Dist_temp(i, i) <> 0 Then Err.Raise(9999)
                For J = 0 To Nrow1 - 1
                    sum_d_i(i) = sum_d_i(i) + Dist_temp(i, J)
                Next J
            Next i

            'calculate q(i,j)
            ReDim Dist_temp2(Nrow1 - 1, Nrow1 - 1)
            ' 9999 acts as a ceiling. If no Q falls below it, for example with very large
            ' distances or NaN values, the check after the search raises.
            minQ = 9999

            'find the min D_ijstar
            For i = 0 To Nrow1 - 1
                For J = i + 1 To Nrow1 - 1
                    ' Neighbor-joining criterion Q(i,j) = d(i,j) - (S_i + S_j)/(N - 2), where N is
                    ' the number of active nodes. N is at least 3 here, because the loop stops
                    ' with two nodes left, so the divisor is never zero. Only J > i is visited, so
                    ' minrow is always less than mincol. On a tie the first pair in row order is
                    ' kept.
                    Dist_temp2(i, J) = Dist_temp(i, J) - (sum_d_i(i) + sum_d_i(J)) / (Nrow1 - 2)
                    If Dist_temp2(i, J) < minQ Then
                        minrow = i
                        mincol = J
                        minQ = Dist_temp2(i, J)
                    End If
                Next J
            Next i

            If minQ = 9999 Then Err.Raise(9999, , "Can't find minimum rate selected distance.")

            'compute branch lengths
            jn_distance = Dist_temp(minrow, mincol) / 2 + (sum_d_i(minrow) - sum_d_i(mincol)) / (2 * (Nrow1 - 2))
            'note sum_d_i(minrow) - sum_d_i(mincol) can take on both positive and negative sign
            'the method is due to Saitou and Nei 1987
            BranchLength2 = Dist_temp(minrow, mincol) - jn_distance

            ancestorindex = Cnt
            Cnt = Cnt + 1
            ancestorindex2 = Cnt
            Cnt = Cnt + 1
            ' The branch at ancestorindex belongs to minrow's side and the one at ancestorindex2
            ' to mincol's side. The design-matrix update below relies on this pairing.
            BranchLengths(ancestorindex) = jn_distance
            BranchLengths(ancestorindex2) = BranchLength2

            '**********************************
            'create tree viewable

            'add 2 new branches
            If strDescendent(minrow) < strDescendent(mincol) Then
                strNexus = "(" & strDescendent(minrow)
                strNexus = strNexus & ":" & CStr(jn_distance)
                strNexus = strNexus & ", " & strDescendent(mincol)
                strNexus = strNexus & ":" & CStr(BranchLength2)
                strNexus = strNexus & ")"
            Else
                strNexus = "(" & strDescendent(mincol) & ":"
                strNexus = strNexus & CStr(BranchLength2) & ", "
                strNexus = strNexus & strDescendent(minrow)
                strNexus = strNexus & ":" & CStr(jn_distance)
                strNexus = strNexus & ")"
            End If
            '**********************************

            'redim names array
            '**********************************
            'delete the two columns to be removed and add new column corresponding to
            'putative ancestor

            'remove the two branches identified by adding renamed branch
            'to the array first remove the higher column number
            If minrow > mincol Then
                RemoveStringFromArray(strDescendent, minrow)
                RemoveStringFromArray(strDescendent, mincol)
            Else
                RemoveStringFromArray(strDescendent, mincol)
                RemoveStringFromArray(strDescendent, minrow)
            End If

            'insert the name and increase the size of the array by 1
            ReDim Preserve strDescendent(Nrow1 - 2)
            'stores the node name or sequence of node names descended

            strDescendent(Nrow1 - 2) = strNexus
            '**********************************

            '**********************************
            'on status matrix
            For j2 = 0 To Nrow1 - 1 'all branches at this level
                'only branches in the growing part get modified
                If j2 <> minrow Then
                    ' Branch ancestorindex lies on the path from every sample under minrow to
                    ' every sample under any other active node, mincol included. So a
                    ' minrow-to-mincol pair gets both new branches. Setting both (i, J) and (J, i)
                    ' keeps X symmetric.
                    For oldrow = 0 To OldRow_kCol(j2).Length - 1
                        For oldcol = 0 To OldRow_kCol(minrow).Length - 1
                            i = OldRow_kCol(j2)(oldrow)
                            J = OldRow_kCol(minrow)(oldcol)
                            X(i, J, ancestorindex) = 1
                            X(J, i, ancestorindex) = 1
                        Next oldcol
                    Next oldrow
                End If
                If j2 <> mincol Then
                    For oldrow = 0 To OldRow_kCol(j2).Length - 1
                        For oldcol = 0 To OldRow_kCol(mincol).Length - 1
                            i = OldRow_kCol(j2)(oldrow)
                            J = OldRow_kCol(mincol)(oldcol)
                            X(i, J, ancestorindex2) = 1
                            X(J, i, ancestorindex2) = 1
                        Next oldcol
                    Next oldrow
                End If
            Next j2

            'complete : design matrix for added col STATUS MATRIX    
            '************************

            Ncol1 = OldRow_kCol(minrow).Length
            Ncol2 = OldRow_kCol(mincol).Length
            ReDim IntTempArray(Ncol1 + Ncol2 - 1)
            'get current iteration column
            For oldrow = 0 To Ncol1 - 1
                IntTempArray(oldrow) = OldRow_kCol(minrow)(oldrow)
            Next oldrow
            For oldrow = 0 To Ncol2 - 1
                IntTempArray(oldrow + Ncol1) = OldRow_kCol(mincol)(oldrow)
            Next oldrow

            'remove old minrow and mincol arrays
            If minrow > mincol Then
                ' Later entries shift down over the removed slots, higher index first. The merged
                ' list then goes last, and the array is trimmed to Nrow1 - 1 entries.
                For i = minrow To Nrow1 - 2
                    OldRow_kCol(i) = OldRow_kCol(i + 1)
                Next i
                For J = mincol To Nrow1 - 3
                    OldRow_kCol(J) = OldRow_kCol(J + 1)
                Next J
                OldRow_kCol(Nrow1 - 2) = IntTempArray
                ReDim Preserve OldRow_kCol(Nrow1 - 2)
            Else
                For J = mincol To Nrow1 - 2
                    OldRow_kCol(J) = OldRow_kCol(J + 1)
                Next J
                For i = minrow To Nrow1 - 3
                    OldRow_kCol(i) = OldRow_kCol(i + 1)
                Next i
                OldRow_kCol(Nrow1 - 2) = IntTempArray
                ReDim Preserve OldRow_kCol(Nrow1 - 2)
            End If

            '*******************************************************************************
            'add new col  DISTANCE MATRIX
            Dim dblTemp(,) As Double
            ' One extra row and column hold the new node at index Nrow1 until the two joined rows
            ' are dropped.
            ReDim dblTemp(Nrow1, Nrow1)
            For i = 0 To Nrow1 - 1
                For J = 0 To Nrow1 - 1
                    dblTemp(i, J) = Dist_temp(i, J)
                Next J
            Next i

            'distance from the new node to each of the other nodes
            For k2 = 0 To Nrow1 - 1
                ' d(new, k) = (d(i, k) + d(j, k) - d(i, j))/2. For d(i,k) = 0.3, d(j,k) = 0.5 and
                ' d(i,j) = 0.4 this gives 0.2. Values computed for k = minrow or mincol are
                ' discarded below.
                dblTemp(k2, Nrow1) = (dblTemp(minrow, k2) + dblTemp(mincol, k2) - dblTemp(minrow, mincol)) / 2
                dblTemp(Nrow1, k2) = dblTemp(k2, Nrow1)
            Next k2
            '********************************************************************

            'now handle the distance array for the next iteration

            'redim dist_temp
            ReDim Dist_temp(Nrow1 - 2, Nrow1 - 2)
            oldcol = 0 'get correct col to remove
            oldrow = 0
            ' Every row and column except minrow and mincol is copied in order. oldcol and oldrow
            ' are one-based counters, hence the - 1. The new node at index Nrow1 lands in the last
            ' slot, Nrow1 - 2.
            For i = 0 To Nrow1
                If i <> minrow Then
                    If i <> mincol Then
                        oldcol += 1
                        oldrow = 0

                        For J = 0 To Nrow1
                            If J <> minrow Then
                                If J <> mincol Then
                                    oldrow += 1
                                    Dist_temp(oldcol - 1, oldrow - 1) = dblTemp(i, J)

                                End If
                            End If
                        Next J

                    End If
                End If
            Next i 'i


            'decreese remaining rows and columns in the status matrix and
            ' distance matrix
            Nrow1 = Nrow1 - 1

        Next k

        'end of iterations last pair of names left
        BranchLength1 = Dist_temp(0, 1)

        'get the last branch length
        BranchLengths(Cnt) = BranchLength1
        '**********************************
        'create tree viewable

        If strDescendent(0) < strDescendent(1) Then
            strNexus = "(" & strDescendent(0)
            strNexus = strNexus & ":" & CStr(BranchLength1 / 2)
            strNexus = strNexus & ", " & strDescendent(1)
            strNexus = strNexus & ":" & CStr(BranchLength1 / 2)
            strNexus = strNexus & ")"
        Else
            strNexus = "(" & strDescendent(1)
            strNexus = strNexus & ":" & CStr(BranchLength1 / 2)
            strNexus = strNexus & ", " & strDescendent(0)
            strNexus = strNexus & ":" & CStr(BranchLength1 / 2)
            strNexus = strNexus & ")"
        End If

        ' The final branch lies on the path between every sample in one remaining cluster and
        ' every sample in the other.
        For i = 0 To OldRow_kCol(0).Length - 1
            For J = 0 To OldRow_kCol(1).Length - 1
                X(OldRow_kCol(0)(i), OldRow_kCol(1)(J), Cnt) = 1
                X(OldRow_kCol(1)(J), OldRow_kCol(0)(i), Cnt) = 1
            Next J
        Next i
        ' This is set only after X and BranchLengths are complete; the output methods raise while
        ' it is False.
        blnTreeMade = True

    End Sub
    ''' <summary>
    ''' Same bookkeeping as MakeTreeNJ, but it joins the closest pair by raw distance and places
    ''' each new node at half that distance above the tips.
    ''' </summary>
    Public Sub MakeTreeUPGMA()
        'makes an upgma tree

        Dim minrow As Integer, mincol As Integer
        Dim i As Integer, J As Integer
        Dim k As Integer
        Dim BranchLength1 As Double
        Dim BranchLength2 As Double
        Dim Dist_temp(,) As Double
        Dim mindistance As Double
        Dim strDescendent() As String, IntTempArray() As Integer, D() As Double
        Dim f As Double, ancestorindex As Integer, ancestorindex2 As Integer
        Dim Ncol1 As Integer, Ncol2 As Integer
        Dim j2 As Integer
        Dim oldrow As Integer, oldcol As Integer
        Dim OldRow_kCol()() As Integer
        'X(i,j,k) = 1 if branch k is used in the difference between samples i and j
        'D(i) is the height of node i above the tips

        ReDim Dist_temp(mNSamples - 1, mNSamples - 1)

        ReDim OldRow_kCol(mNSamples - 1)

        mNBranches = mNSamples * 2 - 3

        ReDim BranchLengths(mNBranches - 1)
        ReDim X(mNSamples - 1, mNSamples - 1, mNBranches - 1)
        For i = 0 To mNSamples - 1
            OldRow_kCol(i) = New Integer() {i}
        Next i

        'initialize distance array
        For i = 0 To mNSamples - 1
            For J = i + 1 To mNSamples - 1

                Dist_temp(i, J) = mDObs(i, J)
                Dist_temp(J, i) = mDObs(i, J)

            Next J

        Next i
        'dist_temp holds the current nsample * nsamples distance matrix
        'diagonal empty

        ReDim D(mNSamples - 1)
        ReDim strDescendent(mNSamples - 1)
        'in the Newick format of the tree when two samples are joined they
        'are given a pair of branches here then tree runs like
        '(Bsu:d,amo:d)
        For J = 0 To mNSamples - 1
            strDescendent(J) = CStr(J)
        Next J 'initialize individual descendents to their own names
        'BranchLengths() holds the limb length

        Dim Cnt As Integer
        Dim Nrow1 As Integer
        'Cnt is the index in BranchLengths of the next branch to be added
        Cnt = 0

        Nrow1 = mNSamples
        For k = 0 To mNSamples - 3
            'initialize the minimum value to really large number
            mindistance = 9999
            'find min Dist() value
            For i = 0 To Nrow1 - 1
                For J = i + 1 To Nrow1 - 1
                    ' Strict < keeps the first closest pair in row order. Only J > i is searched,
                    ' so minrow < mincol.
                    If Dist_temp(i, J) < mindistance Then
                        minrow = i
                        mincol = J
                        mindistance = Dist_temp(i, J)

                    End If
                Next J
            Next i

            'height of the new node is half the minimum distance
            f = 1 / 2 * mindistance
            'compute branch lengths
            BranchLength1 = f - D(minrow)
            BranchLength2 = f - D(mincol)

            ancestorindex = Cnt
            Cnt = Cnt + 1
            ancestorindex2 = Cnt
            Cnt = Cnt + 1

            'Add updated branch lengths for joined branches index to BranchLengths Array
            BranchLengths(ancestorindex) = BranchLength1
            BranchLengths(ancestorindex2) = BranchLength2

            '**********************************
            'create tree viewable

            'add 2 new branches
            If strDescendent(minrow) < strDescendent(mincol) Then
                strNexus = "(" & strDescendent(minrow)
                strNexus = strNexus & ":" & CStr(BranchLength1)
                strNexus = strNexus & ", " & strDescendent(mincol)
                strNexus = strNexus & ":" & CStr(BranchLength2)
                strNexus = strNexus & ")"
            Else
                strNexus = "(" & strDescendent(mincol) & ":"
                strNexus = strNexus & CStr(BranchLength2) & ", "
                strNexus = strNexus & strDescendent(minrow)
                strNexus = strNexus & ":" & CStr(BranchLength1)
                strNexus = strNexus & ")"
            End If
            '**********************************

            'redim names array
            '**********************************
            'delete the two columns to be removed and add new column corresponding to
            'putative ancestor

            'remove the two branches identified by adding renamed branch
            'to the array
            If minrow > mincol Then
                RemoveStringFromArray(strDescendent, minrow)
                RemoveStringFromArray(strDescendent, mincol)
            Else
                RemoveStringFromArray(strDescendent, mincol)
                RemoveStringFromArray(strDescendent, minrow)
            End If
            'insert the name and increase the size of the array by 1
            ReDim Preserve strDescendent(Nrow1 - 2)
            'stores the node name or sequence of node names descended
            strDescendent(Nrow1 - 2) = strNexus
            '**********************************

            '**********************************
            'on status matrix

            For j2 = 0 To Nrow1 - 1 'all branches at this level
                'only branches in the growing part get modified
                If j2 <> minrow Then
                    For oldrow = 0 To OldRow_kCol(j2).Length - 1
                        For oldcol = 0 To OldRow_kCol(minrow).Length - 1
                            i = OldRow_kCol(j2)(oldrow)
                            J = OldRow_kCol(minrow)(oldcol)
                            X(i, J, ancestorindex) = 1
                            X(J, i, ancestorindex) = 1
                        Next oldcol
                    Next oldrow
                End If
                If j2 <> mincol Then
                    For oldrow = 0 To OldRow_kCol(j2).Length - 1
                        For oldcol = 0 To OldRow_kCol(mincol).Length - 1
                            i = OldRow_kCol(j2)(oldrow)
                            J = OldRow_kCol(mincol)(oldcol)
                            X(i, J, ancestorindex2) = 1
                            X(J, i, ancestorindex2) = 1
                        Next oldcol
                    Next oldrow
                End If
            Next j2

            'complete : design matrix for added col STATUS MATRIX    
            '************************

            Ncol1 = OldRow_kCol(minrow).Length
            Ncol2 = OldRow_kCol(mincol).Length
            ReDim IntTempArray(Ncol1 + Ncol2 - 1)
            'get current iteration column
            For oldrow = 0 To Ncol1 - 1
                IntTempArray(oldrow) = OldRow_kCol(minrow)(oldrow)
            Next oldrow
            For oldrow = 0 To Ncol2 - 1
                IntTempArray(oldrow + Ncol1) = OldRow_kCol(mincol)(oldrow)
            Next oldrow

            'add height for the putative ancestor of minrow and mincol
            ReDim Preserve D(Nrow1)
            D(Nrow1) = f
            '*******************************************************************************
            'add new col  DISTANCE MATRIX
            Dim dblTemp(,) As Double
            ReDim dblTemp(Nrow1, Nrow1)
            For i = 0 To Nrow1 - 1
                For J = 0 To Nrow1 - 1
                    dblTemp(i, J) = Dist_temp(i, J)
                Next J
            Next i
            Dim AvgDistance As Double
            'weighted average distance from the new node to each of the other nodes
            For i = 0 To Nrow1 - 1
                If (i <> minrow) Then
                    If (i <> mincol) Then
                        ' The average is weighted by the number of samples in each cluster. A
                        ' two-sample cluster at 0.3 and a one-sample cluster at 0.6 give (0.3*2 +
                        ' 0.6*1)/3 = 0.4.
                        AvgDistance = (dblTemp(minrow, i) * Ncol1 + _
                            dblTemp(mincol, i) * Ncol2) / _
                        (Ncol1 + Ncol2)

                        dblTemp(i, Nrow1) = AvgDistance
                        dblTemp(Nrow1, i) = AvgDistance
                    End If
                End If
            Next i
            '********************************************************************

            'remove the heights of the two joined nodes
            If minrow > mincol Then
                ' The higher index is removed first, as for the labels.
                RemoveDoubleFromArray(D, minrow)
                RemoveDoubleFromArray(D, mincol)
            Else
                RemoveDoubleFromArray(D, mincol)
                RemoveDoubleFromArray(D, minrow)
            End If

            '*******************************
            If minrow > mincol Then
                For i = minrow To Nrow1 - 2
                    OldRow_kCol(i) = OldRow_kCol(i + 1)
                Next i
                For J = mincol To Nrow1 - 3
                    OldRow_kCol(J) = OldRow_kCol(J + 1)
                Next J
                OldRow_kCol(Nrow1 - 2) = IntTempArray
                ReDim Preserve OldRow_kCol(Nrow1 - 2)
            Else
                For J = mincol To Nrow1 - 2
                    OldRow_kCol(J) = OldRow_kCol(J + 1)
                Next J
                For i = minrow To Nrow1 - 3
                    OldRow_kCol(i) = OldRow_kCol(i + 1)
                Next i
                OldRow_kCol(Nrow1 - 2) = IntTempArray
                ReDim Preserve OldRow_kCol(Nrow1 - 2)
            End If

            '********************************************************************
            'now handle the distance array for the next iteration
            'redim dist_temp
            ReDim Dist_temp(Nrow1 - 2, Nrow1 - 2)
            oldcol = 0
            oldrow = 0
            For i = 0 To Nrow1
                If i <> minrow Then
                    If i <> mincol Then
                        oldcol += 1
                        oldrow = 0
                        For J = 0 To Nrow1
                            If J <> minrow Then
                                If J <> mincol Then
                                    oldrow += 1
                                    Dist_temp(oldcol - 1, oldrow - 1) = dblTemp(i, J)
                                End If
                            End If
                        Next J
                    End If
                End If
            Next i 'i

            Nrow1 = Nrow1 - 1

        Next k

        'end of iterations last pair of names left
        f = Dist_temp(0, 1) / 2

        'get the last two branch lengths and names
        BranchLength1 = f - D(0)
        BranchLength2 = f - D(1)
        ' The tree is unrooted, so the two branches at the root are stored as one branch of their
        ' combined length, d(0,1) minus both child heights. The NEXUS string still writes them
        ' separately.
        BranchLengths(Cnt) = BranchLength1 + BranchLength2


        '**********************************
        'create tree viewable


        If strDescendent(0) < strDescendent(1) Then
            strNexus = "(" & strDescendent(0)
            strNexus = strNexus & ":" & CStr(BranchLength1)
            strNexus = strNexus & ", " & strDescendent(1)
            strNexus = strNexus & ":" & CStr(BranchLength2)
            strNexus = strNexus & ")"
        Else
            strNexus = "(" & strDescendent(1)
            strNexus = strNexus & ":" & CStr(BranchLength2)
            strNexus = strNexus & ", " & strDescendent(0)
            strNexus = strNexus & ":" & CStr(BranchLength1)
            strNexus = strNexus & ")"
        End If
        For i = 0 To OldRow_kCol(0).Length - 1
            For J = 0 To OldRow_kCol(1).Length - 1
                X(OldRow_kCol(0)(i), OldRow_kCol(1)(J), Cnt) = 1
                X(OldRow_kCol(1)(J), OldRow_kCol(0)(i), Cnt) = 1
            Next J
        Next i

        blnTreeMade = True
    End Sub

    Public Sub MakeTreeViewFile(Optional ByVal strFileName As String = "")
        'writes out a nexus file that can be viewwed by treeview
        Dim strTreeView As String, i As Integer
        ' Raises unless a tree has been built; strNexus holds the string from the last join.
        If Not blnTreeMade Then Err.Raise(9999)

        If strFileName = "" Then strFileName = Files_GetFileNameToSaveAs("Tree view file | *.tre", "Name of File to Create")

        'build the nexus file
        strTreeView = "#NEXUS" & vbCrLf
        strTreeView = strTreeView & vbCrLf & vbCrLf
        strTreeView = strTreeView & "BEGIN TREES;" & vbCrLf
        strTreeView = strTreeView & "[!]" & vbCrLf
        strTreeView = strTreeView & vbTab & "TRANSLATE" & vbCrLf

        'write the translate table
        For i = 0 To mNSamples - 1
            ' These index numbers must match the numeric tip labels in strNexus. Every entry
            ' except the last ends with a comma.
            strTreeView = strTreeView & vbTab & CStr(i) & vbTab & mSampleIDs(i)
            If i < mNSamples - 1 Then strTreeView = strTreeView & ","
            strTreeView = strTreeView & vbCrLf
        Next i
        strTreeView = strTreeView & vbTab & ";" & vbCrLf

        'write the tree
        strTreeView = strTreeView & "UTREE * Fst_Weir&Cockerham_1984 = " & strNexus & ";" & vbCrLf

        'close out the file
        strTreeView = strTreeView & "ENDBLOCK;"

        ' Files_WriteToFile appends, so the file is started empty.
        Files_MakeTextFile(strFileName)
        Files_WriteToFile(strFileName, strTreeView)

    End Sub

    Public Function DistanceMatrixToString() As String
        ' The distance matrix to a string for display
        Dim myBuilder As New StringBuilder
        Dim i As Integer, J As Integer, MaxIDLength As Integer


        'find max samples length for formatting output
        For i = 0 To mNSamples - 1
            If mSampleIDs(i).Length > MaxIDLength Then MaxIDLength = mSampleIDs(i).Length
        Next i

        'add title string if present
        If mTitle <> "" Then myBuilder.Append(mTitle & vbCrLf & vbCrLf)

        ' Only the lower triangle is printed, and each row ends with "-" for the diagonal. No line
        ' break follows the last row.
        For i = 0 To mNSamples - 1
            myBuilder.Append(mSampleIDs(i).PadRight(MaxIDLength))

            For J = 0 To i - 1
                myBuilder.Append(vbTab & Format(mDObs(i, J), "0.0000"))
            Next J

            myBuilder.Append(vbTab & "   -")
            If i < mNSamples - 1 Then myBuilder.AppendLine()
        Next i

        Return myBuilder.ToString

    End Function
    Public Function ReadDistanceMatrixFromFile(Optional ByVal strPath As String = "") As Boolean
        Dim i As Integer, J As Integer
        Dim DistanceMatrixObject As New DistanceMatrix

        ' On failure nothing here changes, and the previous data remains.
        If DistanceMatrixObject.ReadMatrixFromTextFile(strPath) Then

            mTitle = DistanceMatrixObject.Title
            blnTreeMade = False

            mNSamples = DistanceMatrixObject.NPops
            ReDim mSampleIDs(mNSamples - 1)
            For i = 0 To mNSamples - 1
                mSampleIDs(i) = DistanceMatrixObject.IDs(i)
            Next i

            ' Only the lower triangle of the file's matrix is read and mirrored. The diagonal
            ' stays 0, which MakeTreeNJ requires.
            ReDim mDObs(mNSamples - 1, mNSamples - 1)
            For i = 0 To mNSamples - 1
                For J = 0 To i - 1
                    mDObs(i, J) = DistanceMatrixObject.D(i, J)
                    mDObs(J, i) = mDObs(i, J)
                Next J
            Next i

            Return True
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' Share of variation explained: 1 - sum((fitted - obs)^2) / sum((obs - mean)^2) over the upper
    ''' triangle. A perfect fit gives 1, and a fit worse than the mean gives a negative value.
    ''' </summary>
    Public Function ProportionVariationExplained() As Double
        'returns "proportion" variation in distance explained by tree
        Dim i As Integer, J As Integer
        Dim dblNum As Double, dblDen As Double, dblAvgObsDistance As Double

        Dim MyFittedDistanceMatrix(,) As Double = FittedDistances()

        'find the average distance
        For i = 0 To mNSamples - 1
            For J = i + 1 To mNSamples - 1
                dblAvgObsDistance += mDObs(i, J)
            Next J
        Next i
        dblAvgObsDistance = dblAvgObsDistance / NComparisons

        For i = 0 To mNSamples - 1
            For J = i + 1 To mNSamples - 1
                dblNum += (MyFittedDistanceMatrix(i, J) - mDObs(i, J)) ^ 2
                dblDen += (mDObs(i, J) - dblAvgObsDistance) ^ 2
            Next J
        Next i

        ' If every observed distance is equal, the denominator is 0 and the result is NaN or
        ' negative infinity rather than an error.
        Return 1 - dblNum / dblDen
    End Function


End Class
