''' <summary>
''' Tallies allele observations for genotype data held in parallel arrays that the caller owns:
''' allele IDs per locus, counts per allele, and sample sizes. Each call searches the locus row of
''' mmAlleleIDs for the ID and appends it when it is new. When a locus first exceeds mmMaxNAlleles,
''' the ID and count arrays are widened. One routine keeps counts per population; the other keeps a
''' single-sample form and also returns the allele's column.
''' </summary>
Public Module GeneticDataArrayManagement

    Public Sub AddAlleleToArrays(ByVal pop As Integer, ByVal locus As Integer, _
        ByVal strID As String, ByVal mmNLoci As Integer, ByVal mmNPops As Integer, _
        ByRef mmNAlleles() As Integer, ByRef mmAlleleIDs(,) As String, _
        ByRef mmMaxNAlleles As Integer, ByRef mmAlleleCounts(,,) As Integer, _
        ByRef mmSampleSizes(,) As Integer)
        '-------------------------------------------------------------------------------
        Dim Count As Integer
        Dim Found As Boolean
        '-------------------------------------------------------------------------------
        Found = False
        ' Only the first mmNAlleles(locus) columns of this row hold IDs; later columns are unused
        ' padding left by loci with more alleles.
        For Count = 0 To mmNAlleles(locus) - 1
            If mmAlleleIDs(locus, Count) = strID Then
                Found = True
                Exit For
            End If
        Next Count

        If Found = False Then
            mmNAlleles(locus) += 1
            ' ReDim Preserve may change only the last dimension, so mmNLoci and mmNPops must equal
            ' the arrays' current first bounds. Example: with at most 3 alleles at any locus, a
            ' fourth new ID widens both arrays to 4 columns and is stored in column 3.
            If mmNAlleles(locus) > mmMaxNAlleles Then
                mmMaxNAlleles = mmNAlleles(locus)
                ReDim Preserve mmAlleleIDs(mmNLoci - 1, mmMaxNAlleles - 1)
                ReDim Preserve mmAlleleCounts(mmNPops - 1, mmNLoci - 1, mmMaxNAlleles - 1)

            End If
            mmAlleleIDs(locus, mmNAlleles(locus) - 1) = strID
            mmAlleleCounts(pop, locus, mmNAlleles(locus) - 1) = mmAlleleCounts(pop, locus, mmNAlleles(locus) - 1) + 1
        End If
        If Found = True Then
            mmAlleleCounts(pop, locus, Count) = mmAlleleCounts(pop, locus, Count) + 1
        End If

        ' The sample size grows on every call, whether the allele is new or repeated.
        mmSampleSizes(pop, locus) = mmSampleSizes(pop, locus) + 1

    End Sub

    '= AddAlleleToArrays_SingleSample ===========================================
    Public Function AddAlleleToArrays_SingleSample(ByVal locus As Integer, _
        ByVal strID As String, ByVal mmNLoci As Integer, _
        ByRef mmNAlleles() As Integer, ByRef mmAlleleIDs(,) As String, _
        ByRef mmMaxNAlleles As Integer, ByRef mmAlleleCounts(,) As Integer, _
        ByRef mmSampleSizes() As Integer) As Integer
        '--------------------------------------------------------------------------------
        Dim Count As Integer
        Dim Found As Boolean
        '--------------------------------------------------------------------------------
        If strID = "?" Then
            ' Missing-data codes return -1 and change no IDs, counts or sample size.
            Return -1
        ElseIf strID = "00" Then
            Return -1
        ElseIf strID = "000" Then
            Return -1
        End If

        Found = False
        For Count = 0 To mmNAlleles(locus) - 1
            If mmAlleleIDs(locus, Count) = strID Then
                Found = True
                Exit For
            End If
        Next Count

        If Found = False Then
            mmNAlleles(locus) += 1
            Count = mmNAlleles(locus) - 1
            If mmNAlleles(locus) > mmMaxNAlleles Then
                mmMaxNAlleles = mmNAlleles(locus)
                ReDim Preserve mmAlleleIDs(mmNLoci - 1, mmMaxNAlleles - 1)
                ReDim Preserve mmAlleleCounts(mmNLoci - 1, mmMaxNAlleles - 1)

            End If
            mmAlleleIDs(locus, mmNAlleles(locus) - 1) = strID
            mmAlleleCounts(locus, mmNAlleles(locus) - 1) = _
                    mmAlleleCounts(locus, mmNAlleles(locus) - 1) + 1

        End If
        If Found = True Then
            mmAlleleCounts(locus, Count) = mmAlleleCounts(locus, Count) + 1

        End If

        mmSampleSizes(locus) += 1

        ' This is the matching column, or the new last column for an unseen ID.
        Return Count
    End Function

End Module
