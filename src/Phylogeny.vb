' Builds a neighbour-joining tree from a distance matrix as a nested string with branch lengths,
' and writes a gene tree's Newick string into a NEXUS TREES block. NJTreeNexusString keeps a
' symmetric working matrix and a parallel label array whose order matches its rows. On each pass
' it joins the pair with the smallest adjusted distance, appends a node for the joined pair, then
' removes the two old rows and labels, until two nodes remain. MakeTreeViewFileOfTree works
' independently, taking its Newick text from the tree object.
Imports prisanix.FileProcedures

Public Module Phylogeny

    Public Function NJTreeNexusString(ByRef dij As Double(,)) As String
        Dim a As Double
        Dim i, j As Int32
        Dim n As Int32 = UBound(dij) + 1
        Dim m As Int32
        Dim sTree As String
        Dim Trees(n - 1, n - 1) As Double
        ' Only the upper triangle of dij is read and mirrored, so its lower triangle and diagonal
        ' are ignored and the diagonal of Trees stays zero.
        For i = 0 To n - 2
            For j = i + 1 To n - 1
                Trees(i, j) = dij(i, j)
                Trees(j, i) = dij(i, j)
            Next j
        Next i

        '-------------initialize arrays of use with NJ phases
        Dim Ri() As Double
        Dim DIJ_Star(,) As Double
        Dim IMin, JMin As Int32
        '-------------number the tips as they'll still be numbered
        Dim Labels(n - 1) As String
        For i = 0 To n - 1
            ' Tips are labelled by their row index as text; joined nodes later carry their nested
            ' string as the label.
            Labels(i) = i
        Next i

        m = n
        ' Each pass adds one node and removes two, so after n - 2 passes exactly two active nodes
        ' remain for the final join.
        For tt = 0 To n - 3 'loop through all pairs of nodes to join

            '-------------populate primary matrices
            '-----------------populate Ri
            ReDim Ri(m - 1)
            For i = 0 To m - 1
                ' A non-zero diagonal would distort the row sums Ri, which add the distances from
                ' node i to every active node.
                If Trees(i, i) <> 0 Then Err.Raise(9999)
                For j = 0 To m - 1
                    Ri(i) += Trees(i, j)
                Next j
            Next i

            '-----------------populate Dij_Star
            ReDim DIJ_Star(m - 1, m - 1)
            Dim MinDIJ_Star As Double = 9999
            For i = 0 To m - 1
                For j = i + 1 To m - 1
                    ' For example, with m = 4, Trees(i, j) = 4, Ri(i) = 10 and Ri(j) = 6, the
                    ' adjusted distance is 4 - 16 / 2 = -4.
                    DIJ_Star(i, j) = Trees(i, j) - (Ri(i) + Ri(j)) / (m - 2)
                    If DIJ_Star(i, j) < MinDIJ_Star Then
                        IMin = i
                        JMin = j
                        MinDIJ_Star = DIJ_Star(i, j)
                    End If
                Next j
            Next i
            ' Raises an error if no pair's adjusted distance fell below the starting value of
            ' 9999.
            If MinDIJ_Star = 9999 Then Err.Raise(9999, , "Can't find minimum rate selected distance.")

            '-------------add two sequences
            Dim ij As String

            '-----------------populate distances from new node to old nodes
            Dim diu, dju As Double
            ' The pair distance is split by the difference in row sums. With Trees = 4, Ri(IMin) =
            ' 10, Ri(JMin) = 6 and m = 4, diu = 2 + 4 / 4 = 3 and dju = 1.
            diu = Trees(IMin, JMin) / 2 + (Ri(IMin) - Ri(JMin)) / (2 * (m - 2))
            dju = Trees(IMin, JMin) - diu
            ' The branch whose label compares lower as a string is written first, and each label
            ' keeps its own branch length.
            If Labels(IMin) < Labels(JMin) Then
                ij = "(" & Labels(IMin)
                ij &= ":" & diu
                ij &= ", " & Labels(JMin)
                ij &= ":" & dju
                ij &= ")"
            Else
                ij = "(" & Labels(JMin) & ":"
                ij &= dju & ", "
                ij &= Labels(IMin)
                ij &= ":" & diu
                ij &= ")"
            End If
            m += 1
            ReDim Preserve Labels(m - 1)
            Labels(m - 1) = ij


            '-------------copy existing TREES into new matrix
            Dim newTrees(m - 1, m - 1) As Double
            For i = 0 To m - 2
                For j = 0 To m - 2
                    newTrees(i, j) = Trees(i, j)
                Next j
            Next i


            '-------------add new row into TREES matrix
            For i = 0 To m - 2
                ' This is the distance from the new node to node i. With d(IMin, i) = 5, d(JMin,
                ' i) = 7 and d(IMin, JMin) = 4, it is (5 + 7 - 4) / 2 = 4.
                newTrees(i, m - 1) = (newTrees(IMin, i) + newTrees(JMin, i) - newTrees(IMin, JMin)) / 2
                newTrees(m - 1, i) = newTrees(i, m - 1)
            Next i

            '-------------eliminate old labels
            If IMin > JMin Then
                For i = IMin To m - 2
                    Labels(i) = Labels(i + 1)
                Next i
                For i = JMin To m - 3
                    Labels(i) = Labels(i + 1)
                Next i
            Else
                For i = JMin To m - 2
                    Labels(i) = Labels(i + 1)
                Next i
                For i = IMin To m - 3
                    Labels(i) = Labels(i + 1)
                Next i
            End If
            ReDim Preserve Labels(m - 1)

            '-------------eliminate rows IMin and JMin from TREES matrix
            m -= 2
            ReDim Trees(m - 1, m - 1)
            Dim k, kk As Int32
            k = 0
            kk = 0
            ' The rows and columns of IMin and JMin are skipped while the others keep their order,
            ' so the new node ends up last, matching the label array.
            For i = 0 To m + 1
                If i = IMin Or i = JMin Then
                Else
                    k += 1
                    kk = 0
                    For j = 0 To m + 1
                        If j = IMin Or j = JMin Then
                        Else
                            kk += 1
                            Trees(k - 1, kk - 1) = newTrees(i, j)
                        End If
                    Next j
                End If
            Next i
        Next tt
        '---------make the end string for Trees(,)
        a = Trees(0, 1) / 2
        ' The last two remaining nodes are joined directly, their distance split between the two
        ' branches.
        If Labels(0) < Labels(1) Then
            sTree = "(" & Labels(0)
            sTree &= ":" & a
            sTree &= ", " & Labels(1)
            sTree &= ":" & a
            sTree &= ")"
        Else
            sTree = "(" & Labels(1)
            sTree &= ":" & a
            sTree &= ", " & Labels(0)
            sTree &= ":" & a
            sTree &= ")"
        End If
        Return sTree
    End Function


    ''' <summary>
    ''' Builds the translate table, in which each repeated GeneticID gets extra underscores, e.g.
    ''' IDs 3, 3, 3 become "3", "3_" and "3__". NodeCounts is indexed by GeneticID.
    ''' </summary>
    Public Sub MakeTreeViewFileOfTree(ByRef Tree As CGeneTree)

        Dim i, j As Int32
        Dim sNodeLabels(Tree.NTips - 1) As String
        Dim NodeCounts(Tree.NNodes - 1) As Int32
        For i = 0 To Tree.NTips - 1
            Dim a As Int32 = Tree.GeneticIDs(i)
            NodeCounts(a) += 1
            sNodeLabels(i) = Tree.GeneticIDs(i)
            For j = 1 To NodeCounts(a) - 1
                sNodeLabels(i) += "_"
            Next j
        Next i
        Dim FileToWriteIn As String
        Dim NewickTreeString As String = Tree.NewickString()
        FileToWriteIn = Files_GetFileNameToSaveAs("Tree Files | .tre", "Name of File to Create")
        Dim sFile As String = "#NEXUS" & vbNewLine
        sFile &= vbNewLine & vbNewLine
        sFile &= "BEGIN TREES;" & vbNewLine
        sFile &= "[!]" & vbNewLine
        sFile &= vbTab & "TRANSLATE" & vbNewLine
        For i = 0 To Tree.NTips - 2
            sFile &= vbTab & vbTab & i & vbTab & sNodeLabels(i) & "," & vbNewLine
        Next i
        sFile &= vbTab & vbTab & i & vbTab & sNodeLabels(i) & vbNewLine
        sFile &= vbTab & vbTab & ";" & vbNewLine
        sFile &= "TREE * no_id = " & NewickTreeString & ";" & vbNewLine
        sFile &= "ENDBLOCK;"

        ' The whole NEXUS text is assembled in memory before this single write to the chosen file
        ' name.
        Files_WriteToFile(FileToWriteIn, sFile)

    End Sub
End Module
