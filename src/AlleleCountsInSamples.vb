''' <summary>
''' Holds allele counts indexed as (population, locus, allele slot). At each locus the used slots
''' are 0 to NAlleles(locus) - 1. All loci share the width MaxNAlleles, and slots past a locus's
''' count stay zero.
''' </summary>
Public Class AlleleCountsInSamples
    'Class to deal with allele counts within populations (usually).


    'populations
    Protected mID As String 'name of this file
    Protected mNPops As Integer
    Protected mPopIDs() As String
    Protected mLocusIDs() As String
    Protected mNLoci As Integer
    Public Hierarchy As prisanix.Hierarchy
    Public HierarchyPresent As Boolean

    Private mNAlleles() As Integer 'this is an array of the number of alleles at each locus
    Private mAlleleIDs(,) As Integer
    Private mAlleleFrequencies(,,) As Double 'an array of alleles in loci in pops
    Private mAlleleCounts(,,) As Integer
    Private mMaxNAlleles As Integer
    Private mSampleSizes(,) As Integer
    Private mAlleleCountsGlobal(,) As Integer 'allele counts over all pops
    Protected mblnCalculatedSampleSizes As Boolean
    Protected mblnCalculatedAlleleFrequencies As Boolean
    Protected mblnCalculatedAlleleCountsGlobal As Boolean
    Private mAlleleCountsToString As String
    Private mDataMissing(,) As Boolean

    ReadOnly Property ID() As String
        Get
            ID = mID
        End Get
    End Property
    ReadOnly Property LocusIDs() As String()
        Get
            LocusIDs = mLocusIDs
        End Get
    End Property
    ReadOnly Property PopIDs() As String()
        Get
            PopIDs = mPopIDs
        End Get
    End Property
    ReadOnly Property NPops() As Integer
        Get
            NPops = mNPops
        End Get
    End Property

    ReadOnly Property NLoci() As Integer
        Get
            NLoci = mNLoci
        End Get
    End Property

    ''' <summary>
    ''' On failure the default False is returned and any existing Hierarchy is kept.
    ''' </summary>
    Function OpenHierarchyFile() As Boolean
        Dim C As New prisanix.Hierarchy
        If C.OpenHierarchyFile(Me.PopIDs, "") Then
            Hierarchy = C
            HierarchyPresent = True
            OpenHierarchyFile = True
        Else
            'error(es) handled in class
        End If
    End Function

    Function CloseHierarchy() As Boolean
        Hierarchy = Nothing
        HierarchyPresent = False
    End Function

    ReadOnly Property DataMissing() As Boolean(,)
        Get
            ' Computed once for each data set loaded, so later changes to sample sizes are not
            ' reflected.
            If mDataMissing Is Nothing Then
                ReDim mDataMissing(NPops - 1, NLoci - 1)
                Dim i As Integer
                Dim j As Integer
                For i = 0 To NPops - 1
                    For j = 0 To NLoci - 1
                        If SampleSizes(i, j) = 0 Then mDataMissing(i, j) = True
                    Next j
                Next i
            End If
            DataMissing = mDataMissing
        End Get
    End Property

    ReadOnly Property AlleleCountsGlobal() As Integer(,)
        'allele counts for a given locus over all populations
        'needs to be calculated each time a sample/allele is added.
        Get
            ' The ReDim clears the array, so the sums restart from zero on each recalculation.
            If mAlleleCountsGlobal Is Nothing Or mblnCalculatedAlleleCountsGlobal = False Then
                Dim i As Integer
                Dim j As Integer
                Dim k As Integer
                ReDim mAlleleCountsGlobal(NLoci - 1, MaxNAlleles - 1)
                For i = 0 To NPops - 1
                    For j = 0 To NLoci - 1
                        For k = 0 To NAlleles(j) - 1
                            mAlleleCountsGlobal(j, k) += AlleleCounts(i, j, k)
                        Next k
                    Next j
                Next i
            End If
            AlleleCountsGlobal = mAlleleCountsGlobal
        End Get
    End Property

    Function AlleleCountsToString() As String
        'Returns the AlleleCounts matrix as a viewable string
        'to facilitate display.
        'Does not put the object in GUI-friendly format.

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim strTemp As String
        Dim strOut As String
        Dim intMaxNLenPopID As Integer
        ' The display string is cached. Routines that add alleles or load data clear it.
        If mAlleleCountsToString = "" Then
            'calculate length of biggest popID
            For i = 0 To NPops - 1
                If Len(PopIDs(i)) > intMaxNLenPopID Then intMaxNLenPopID = Len(PopIDs(i))
            Next i

            For j = 0 To NLoci - 1
                strTemp = ""
                strTemp = strTemp & "Locus: " & LocusIDs(j) & vbCrLf
                'put first line (with allele numbers) together
                strTemp = strTemp & " ".PadRight(intMaxNLenPopID + 4)
                For k = 0 To NAlleles(j) - 1
                    strTemp = strTemp & CStr(AlleleIDs(j, k)).PadLeft(6)
                Next k
                strTemp = strTemp & vbCrLf
                'put each population onto a line
                For i = 0 To NPops - 1
                    strTemp = strTemp & PopIDs(i).PadRight(intMaxNLenPopID + 4)
                    For k = 0 To NAlleles(j) - 1
                        strTemp = strTemp & CStr(AlleleCounts(i, j, k)).PadLeft(6)
                    Next k
                    strTemp = strTemp & vbCrLf
                Next i
                If j < NLoci - 1 Then
                    strTemp = strTemp & vbCrLf
                End If
                'that's for this one locus, adding to the output string.
                strOut = strOut & strTemp
            Next j
            mAlleleCountsToString = strOut
        End If
        Return mAlleleCountsToString
    End Function

    Function SampleSizesToString() As String
        'Returns the object as it can be viewed.
        'Does not put the object in GUI-friendly format.

        Dim i As Integer
        Dim j As Integer
        Dim strTemp As String
        Dim strOut As String

        Dim intMaxNLenPopID As Integer
        For i = 0 To NPops - 1
            If Len(PopIDs(i)) > intMaxNLenPopID Then intMaxNLenPopID = Len(PopIDs(i))
        Next i

        strOut = vbTab

        For j = 0 To NLoci - 1
            strOut = strOut & LocusIDs(j)
            If j < NLoci - 1 Then strOut = strOut & vbTab
        Next j
        strOut = strOut & vbCrLf

        For i = 0 To NPops - 1
            strTemp = PopIDs(i).PadRight(intMaxNLenPopID + 4)
            For j = 0 To NLoci - 1
                strTemp = strTemp & CStr(SampleSizes(i, j)).PadLeft(6)
                If j < NLoci - 1 Then
                    strTemp = strTemp & vbTab
                End If
            Next j
            If i < NPops - 1 Then
                strTemp = strTemp & vbCrLf
            End If
            strOut = strOut & strTemp
        Next i
        Return strOut
    End Function

    Sub AddAllele(ByVal pop As Integer, ByVal locus As Integer, ByVal strID As String)

        mAlleleCountsToString = ""

        'add allele counts
        '(implies that allele ID and pop/locus conbination exist already)
        Dim i As Integer
        Dim blnFound As Boolean = False
        For i = 0 To NAlleles(locus) - 1
            ' IDs are compared as numbers, so "07" and "7" name the same allele. A non-numeric
            ' strID makes CDbl throw.
            If AlleleIDs(locus, i) = CDbl(strID) Then
                blnFound = True
                Exit For
            End If
        Next
        If blnFound = False Then
            'add new allele
            NAlleles(locus) += 1
            ' ReDim Preserve can only change the last dimension, which is why the allele slot is
            ' the last index of every array. The width grows only when one locus outgrows the
            ' width shared by all loci.
            If NAlleles(locus) > MaxNAlleles Then 'if more alleles than we have room for
                MaxNAlleles = NAlleles(locus)
                'add new column
                ReDim Preserve AlleleIDs(NLoci - 1, MaxNAlleles - 1)
                ReDim Preserve AlleleCounts(NPops - 1, NLoci - 1, MaxNAlleles - 1)
            End If
            AlleleIDs(locus, NAlleles(locus) - 1) = CInt(strID)
            AlleleCounts(pop, locus, NAlleles(locus) - 1) += 1
        End If
        ' After Exit For, i still holds the slot of the matching allele.
        If blnFound Then
            AlleleCounts(pop, locus, i) += 1
        End If

        'set flags
        mblnCalculatedAlleleCountsGlobal = False
        mblnCalculatedAlleleFrequencies = False

        ' Each call adds one gene copy, so sample sizes count genes, not individuals.
        mSampleSizes(pop, locus) += 1

    End Sub

    Sub AddAlleleID(ByVal locus As Integer, ByVal strID As String)
        'deals with adding new allele of known locus to existing structure

        Dim blnFound As Boolean
        Dim i As Integer

        mAlleleCountsToString = ""

        blnFound = False
        For i = 0 To NAlleles(locus) - 1
            If AlleleIDs(locus, i) = CDbl(strID) Then
                blnFound = True
                Exit For
            End If
        Next i
        ' The ID table and the count array are widened together. No count or sample size changes.
        If blnFound = False Then
            'add new allele
            NAlleles(locus) += 1
            If NAlleles(locus) > MaxNAlleles Then 'if more alleles than we have room for
                MaxNAlleles = NAlleles(locus)
                'add new column
                ReDim Preserve AlleleIDs(NLoci - 1, MaxNAlleles - 1)
                ReDim Preserve AlleleCounts(NPops - 1, NLoci - 1, MaxNAlleles - 1)
            End If
            AlleleIDs(locus, NAlleles(locus) - 1) = CInt(strID)
        End If

    End Sub



    ''' <summary>
    ''' Computes one theta over all populations. Numerator terms A and denominator terms B are
    ''' summed over every allele and locus before the single division, so this is a ratio of sums
    ''' and not a mean of per-locus values.
    ''' </summary>
    Function ThetaWC() As Double
        Dim i As Integer
        Dim j As Integer
        Dim r As Integer
        Dim K As Integer
        Dim NSum As Integer
        Dim NsquaredSum As Integer
        Dim GlobalAlleleCount As Integer
        Dim intSampleSize As Integer
        Dim nbar As Double
        Dim nc As Double
        Dim GlobalAlleleFreq As Double
        Dim dblAlleleFreq As Double
        Dim MSP As Double
        Dim A As Double
        Dim B As Double
        Dim VHat As Double
        Dim VHat2 As Double
        Dim SSC As Double
        Dim SSB As Double

        SSC = 0
        SSB = 0
        K = Me.NPops

        For i = 0 To Me.NLoci - 1
            NSum = 0
            NsquaredSum = 0
            For j = 0 To K - 1
                NSum += SampleSizes(j, i)
                NsquaredSum += SampleSizes(j, i) ^ 2
            Next j
            nbar = NSum / K
            ' Example: sample sizes 10 and 30 give NSum 40, NsquaredSum 1000, nbar 20 and nc = (40
            ' - 25) / 1 = 15. At least two populations and a nonzero total at each locus are
            ' needed, or the results are not finite.
            nc = (1 / (K - 1)) * (NSum - (NsquaredSum / NSum))

            For r = 0 To Me.NAlleles(i) - 1
                GlobalAlleleCount = 0
                For j = 0 To K - 1
                    GlobalAlleleCount += AlleleCounts(j, i, r)
                Next j
                ' This is the pooled frequency weighted by sample size.
                GlobalAlleleFreq = GlobalAlleleCount / NSum

                MSP = 0
                For j = 0 To K - 1
                    intSampleSize = SampleSizes(j, i)
                    dblAlleleFreq = AlleleFrequencies(j, i, r)
                    MSP += intSampleSize * (dblAlleleFreq - GlobalAlleleFreq) ^ 2
                Next j
                MSP /= K - 1
                MSP /= nbar

                A = GlobalAlleleFreq * (1 - GlobalAlleleFreq) - (K - 1) / K * MSP
                A /= nbar - 1
                A = MSP - A

                VHat = (nc - 1) / (nbar - 1)
                VHat = VHat * GlobalAlleleFreq * (1 - GlobalAlleleFreq)
                VHat2 = 1 + (K - 1) * (nbar - nc) / (nbar - 1)
                VHat2 = VHat2 * MSP / K
                B = VHat + VHat2

                SSC += A
                SSB += B
            Next r
        Next i

        ' -999 marks a zero denominator, for example when every locus carries a single allele, so
        ' that p(1 - p) and MSP are both zero.
        If SSB <> 0 Then
            Return SSC / SSB
        Else
            Return -999
        End If

    End Function

    ''' <summary>
    ''' Divides every Ds entry by H / (1 - H), where H is the mean expected heterozygosity. Example:
    ''' H = 0.75 gives a divisor of 3, so 0.6 becomes 0.2.
    ''' </summary>
    Function Ds_Dornelor() As Double(,)
        'implements Dornelor's Ds which takes into account pop-size variation
        'Returns dblDs matrix follows.

        Dim Ds(,) As Double
        Dim Ds0(,) As Double 'to hold -alogs (distance)
        Dim Hexp As Double 'Expected heterozygosity for sanity check calc
        Dim Sanitycheck As Double
        Dim i As Integer
        Dim j As Integer

        'The two matrices have to match, and this step is unavoidable
        Ds = Me.Ds()
        ReDim Ds0(NPops - 1, NPops - 1)

        'this is the sanity check calculation
        Hexp = Me.HexpGlobal

        If Hexp < 1 Then Sanitycheck = Hexp / (1 - Hexp)
        If Hexp = 1 Then Sanitycheck = 0
        '(if Hexp > 1 then it just carries on with the missing data)
        For i = 0 To NPops - 1
            For j = 0 To NPops - 1
                If Sanitycheck > 0 Then
                    Ds0(i, j) = Ds(i, j) / Sanitycheck
                End If
                If Sanitycheck = 0 Then
                    ' When H is 1 or above, Sanitycheck stays 0 and every entry is 0.
                    Ds0(i, j) = 0
                End If
            Next j
        Next i

        Return Ds0

    End Function

    ''' <summary>
    ''' Jx holds the first sample's corrected sum of p^2 and Jy the second's, while Jxy holds the
    ''' cross product. Each is averaged over loci, and D = -ln(Jxy / sqrt(Jx * Jy)). The diagonal
    ''' stays 0 from the ReDim.
    ''' </summary>
    Function Ds() As Double(,)
        'chord distance using Bowcock et al. allowing for missing data.
        'Returns dblDs matrix.
        'This measure is a bad one, undocumented because it's rubbish!

        Dim dblDs(,) As Double
        Dim Jy As Double
        Dim Jx As Double
        Dim Jxy As Double
        Dim Jx_Locus As Double
        Dim Jy_Locus As Double
        Dim Jxy_Locus As Double

        Dim i As Integer
        Dim j As Integer
        Dim iLocus As Integer
        Dim n As Integer

        'The two matrices have to match, and this step is unavoidable
        ReDim dblDs(NPops - 1, NPops - 1)

        'First alter counts to freqs (since they may not match it's easier here then cross ref pop-by pop).
        'The altered the counts remain in the object.

        'Then follow the formula to work out the Ds between 2 pops.
        'actual calculation:
        For i = 0 To NPops - 1
            For j = i + 1 To NPops - 1
                Jx = 0
                Jy = 0
                Jxy = 0
                For iLocus = 0 To NLoci - 1
                    'work over each locus for each paired comparison
                    Jx_Locus = 0
                    Jy_Locus = 0
                    Jxy_Locus = 0
                    For n = 0 To NAlleles(iLocus) - 1
                        'sum products of alleles over all alleles
                        Jx_Locus += AlleleFrequencies(i, iLocus, n) ^ 2
                        Jy_Locus += AlleleFrequencies(j, iLocus, n) ^ 2
                        Jxy_Locus += AlleleFrequencies(i, iLocus, n) * AlleleFrequencies(j, iLocus, n)
                    Next n
                    ' Nei's correction (n sum p^2 - 1) / (n - 1) makes sum p^2 unbiased. Example:
                    ' n = 10 and sum 0.4 give 0.333. A sample size of 1 divides by zero here.
                    Jx_Locus = (Jx_Locus * SampleSizes(i, iLocus) - 1) / (SampleSizes(i, iLocus) - 1)
                    Jy_Locus = (Jy_Locus * SampleSizes(j, iLocus) - 1) / (SampleSizes(j, iLocus) - 1)

                    Jx += Jx_Locus
                    Jy += Jy_Locus
                    Jxy += Jxy_Locus

                Next iLocus

                Jx /= NLoci
                Jy /= NLoci
                Jxy /= NLoci

                If Jx * Jy > 0 Then
                    ' A pair sharing no alleles has Jxy 0, which gives an infinite distance.
                    dblDs(i, j) = -Math.Log(Jxy / Math.Sqrt(Jy * Jx))
                Else
                    ' 9999 marks a pair where either sample has a zero homozygosity sum.
                    dblDs(i, j) = 9999
                End If

                dblDs(j, i) = dblDs(i, j)

            Next j
        Next i
        Return dblDs

    End Function

    ''' <summary>
    ''' Applies the same estimator to each pair with K = 2. The pooled frequency is rebuilt from the
    ''' two samples only. The diagonal stays 0, and a zero denominator gives -999.
    ''' </summary>
    Function ThetaWCPairwise() As Double(,)

        Dim i As Integer
        Dim j As Integer
        Dim Locus As Integer
        Dim Allele As Integer
        Dim K As Integer
        Dim n1 As Integer
        Dim n2 As Integer
        Dim NSum As Integer
        Dim NsquaredSum As Integer
        Dim nbar As Double
        Dim nc As Double
        Dim Pop1AlleleFreq As Double
        Dim Pop2AlleleFreq As Double
        Dim GlobalAlleleFreq As Double
        Dim MSP As Double
        Dim A As Double
        Dim B As Double
        Dim VHat As Double
        Dim VHat2 As Double
        Dim numsAlAv As Double
        Dim denomsAlAv As Double
        Dim ThetaArray(,) As Double

        numsAlAv = 0
        denomsAlAv = 0
        K = NPops
        ReDim ThetaArray(K - 1, K - 1)

        For i = 0 To K - 1
            For j = i + 1 To K - 1
                numsAlAv = 0
                denomsAlAv = 0 'need to reinitialise these variables here for each population comparison.
                For Locus = 0 To NLoci - 1
                    n1 = SampleSizes(i, Locus)
                    n2 = SampleSizes(j, Locus)
                    NSum = n1 + n2
                    NsquaredSum = n1 ^ 2 + n2 ^ 2
                    nbar = NSum / 2
                    ' With K = 2, the factor 1 / (K - 1) is 1. Example: n1 = 10 and n2 = 30 give
                    ' nc = 40 - 1000 / 40 = 15.
                    nc = NSum - NsquaredSum / NSum

                    For Allele = 0 To NAlleles(Locus) - 1
                        Pop1AlleleFreq = AlleleFrequencies(i, Locus, Allele)
                        Pop2AlleleFreq = AlleleFrequencies(j, Locus, Allele)
                        GlobalAlleleFreq = (n1 * Pop1AlleleFreq + n2 * Pop2AlleleFreq) / (n1 + n2)
                        MSP = (n1 * (Pop1AlleleFreq - GlobalAlleleFreq) ^ 2 + n2 * (Pop2AlleleFreq - GlobalAlleleFreq) ^ 2) / nbar
                        ' 0.5 is (K - 1) / K for two samples.
                        A = MSP - 1 / (nbar - 1) * (GlobalAlleleFreq * (1 - GlobalAlleleFreq) - 0.5 * MSP)
                        VHat = (nc - 1) / (nbar - 1)
                        VHat *= GlobalAlleleFreq * (1 - GlobalAlleleFreq)
                        VHat2 = 1 + (nbar - nc) / (nbar - 1)
                        VHat2 *= MSP / 2
                        B = VHat + VHat2
                        numsAlAv += A
                        denomsAlAv += B
                    Next Allele

                Next Locus
                If denomsAlAv <> 0 Then ThetaArray(i, j) = numsAlAv / denomsAlAv
                If denomsAlAv = 0 Then ThetaArray(i, j) = -999
                ThetaArray(j, i) = ThetaArray(i, j)
            Next j
        Next i

        Return ThetaArray

    End Function

    Function AlleleNumber(ByVal locus As Integer, ByVal strID As String, Optional ByVal blnAddID As Boolean = True) As Integer
        'returns the number of the allele in question based on its ID for that locus
        'if the allele is not in there already, it adds a new allele ID (if blnAddID = True)
        'and returns the appropriate number.
        'If not, returns -1.
        'Note that it is 0-based.

        Dim i As Integer

        mAlleleCountsToString = ""

        ' IDs are compared numerically, so "012" returns the same slot as "12".
        For i = 0 To NAlleles(locus) - 1
            If AlleleIDs(locus, i) = CDbl(strID) Then
                Return i
            End If
        Next i

        If blnAddID Then
            'add new allele
            NAlleles(locus) += 1
            Dim intRecentN As Integer = NAlleles(locus) - 1
            If NAlleles(locus) > MaxNAlleles Then 'if more alleles than we have room for
                ' Before the increment NAlleles(locus) was at most MaxNAlleles, so growing by one
                ' slot is always enough.
                MaxNAlleles += 1
                'add new column
                ReDim Preserve mAlleleIDs(NLoci - 1, MaxNAlleles - 1)
                ReDim Preserve mAlleleCounts(NPops - 1, NLoci - 1, MaxNAlleles - 1)

                ' Frequencies are recomputed on the next read, at the new width.
                mblnCalculatedAlleleFrequencies = False 'breaks link between different samples.
            End If
            mAlleleIDs(locus, intRecentN) = CInt(strID)
            Return intRecentN
        Else
            Return -1
        End If

    End Function

    Property NAlleles() As Integer()
        'This is an integer array indexing the arrangement of alleles at each locus

        Get
            'Returns the actual number of alleles per locus
            If mNAlleles Is Nothing Then
                CountAlleles()
            End If
            Return mNAlleles
        End Get
        Set(ByVal Value As Integer())
            mNAlleles = Value
        End Set
    End Property

    Property AlleleIDs() As Integer(,)
        Get
            ' With no loaded IDs, as after OpenSPAMBaseline on a new object, slots get IDs 1, 2, 3
            ' and so on, in column order.
            If mAlleleIDs Is Nothing Then
                ReDim mAlleleIDs(NLoci - 1, MaxNAlleles - 1)
                Dim i As Integer
                Dim j As Integer
                For i = 0 To NLoci - 1
                    For j = 0 To NAlleles(i) - 1
                        mAlleleIDs(i, j) = j + 1
                    Next j
                Next i
            End If
            AlleleIDs = mAlleleIDs
        End Get
        Set(ByVal Value As Integer(,))
            mAlleleIDs = Value
        End Set
    End Property

    ''' <summary>
    ''' A slot counts only if some population holds a copy of it. Empty slots are not counted,
    ''' wherever they lie.
    ''' </summary>
    Sub CountAlleles()
        'This procedure just gets the number of alleles in the original data.
        'especially the denovo case..

        Dim i As Integer
        Dim j As Integer

        Dim k As Integer
        Dim intCounter As Integer
        Dim intUpper As Integer = -1

        ReDim mNAlleles(NLoci - 1)
        If Not AlleleCounts Is Nothing Then intUpper = AlleleCounts.GetUpperBound(2)

        For i = 0 To NLoci - 1
            For j = 0 To intUpper
                intCounter = 0
                For k = 0 To NPops - 1
                    intCounter += AlleleCounts(k, i, j)
                Next k
                If intCounter > 0 Then mNAlleles(i) += 1
            Next j
        Next i

    End Sub

    Property AlleleFrequencies() As Double(,,)
        'This is a 3D array containing the allele frequencies of every allele
        'in input pops coresponding to those in Data.

        'Now private variable - this property gives the functionality
        'of forcing calculation if it hasn't been already done.

        Get
            ' Frequencies are computed lazily. Any change to counts or slot order must clear
            ' mblnCalculatedAlleleFrequencies so that stale values are not returned.
            If mblnCalculatedAlleleFrequencies = False Then
                CalculateAlleleFrequencies()
                AlleleFrequencies = mAlleleFrequencies
            ElseIf mblnCalculatedAlleleFrequencies = True Then
                AlleleFrequencies = mAlleleFrequencies
            End If
        End Get
        Set(ByVal Value As Double(,,))
            ' Assigned frequencies are kept and not recomputed until the flag is cleared.
            mAlleleFrequencies = Value
            mblnCalculatedAlleleFrequencies = True
        End Set
    End Property

    Property AlleleCounts() As Integer(,,)
        Get
            AlleleCounts = mAlleleCounts
        End Get
        Set(ByVal Value As Integer(,,))
            mAlleleCounts = Value
        End Set
    End Property
    Property SampleSizes() As Integer(,)
        Get
            SampleSizes = mSampleSizes
        End Get
        Set(ByVal Value As Integer(,))
            mSampleSizes = Value
        End Set
    End Property

    Function SampleSizeMinimum(ByVal blnIncludeZero As Boolean) As Integer
        'returns the smallest sample size in all loci and all populations.
        Dim intMin As Integer
        Dim intTemp As Integer
        Dim j As Integer
        Dim i As Integer

        ' Integer.MaxValue is returned when no cell qualifies, such as when every size is zero and
        ' zeros are excluded.
        intMin = Integer.MaxValue
        For i = 0 To NPops - 1
            For j = 0 To NLoci - 1
                intTemp = SampleSizes(i, j)
                If blnIncludeZero = True Then
                    If intTemp < intMin Then intMin = intTemp
                End If
                If blnIncludeZero = False Then
                    If intTemp > 0 And intTemp < intMin Then intMin = intTemp
                End If
            Next j
        Next i
        SampleSizeMinimum = intMin

    End Function

    ''' <summary>
    ''' Packs the non-empty slots to the front in their original order, moving IDs with their
    ''' counts, then trims the shared width to the largest remaining count.
    ''' </summary>
    Sub RemoveAllelesWithZeroCount()
        'To be run once all data are read in.  Will simplify as avoids degenerate cases.

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim intCount As Integer
        Dim intPos As Integer
        Dim blnIsZero() As Boolean

        For i = 0 To NLoci - 1
            ReDim blnIsZero(NAlleles(i) - 1)
            For j = NAlleles(i) - 1 To 0 Step -1
                intCount = 0
                For k = 0 To NPops - 1
                    intCount += AlleleCounts(k, i, j)
                Next k
                If intCount = 0 Then
                    blnIsZero(j) = True
                End If
            Next j
            intPos = 0
            For j = 0 To NAlleles(i) - 1
                If blnIsZero(j) = False Then
                    If Not j = intPos Then
                        For k = 0 To NPops - 1
                            AlleleCounts(k, i, intPos) = AlleleCounts(k, i, j)
                        Next k
                        AlleleIDs(i, intPos) = AlleleIDs(i, j)
                    End If
                    intPos += 1
                End If
            Next j
            ' The freed slots are emptied, so no old count or ID stays behind.
            For j = intPos To NAlleles(i) - 1
                For k = 0 To NPops - 1
                    AlleleCounts(k, i, j) = 0
                Next k
                AlleleIDs(i, j) = 0
            Next j
            NAlleles(i) = intPos
        Next i
        Dim intMaxNAlleles As Integer = 0
        For i = 0 To NLoci - 1
            If NAlleles(i) > intMaxNAlleles Then intMaxNAlleles = NAlleles(i)
        Next i

        If Not intMaxNAlleles = MaxNAlleles Then

            'trim alleleCounts and AlleleIDs
            MaxNAlleles = intMaxNAlleles
            ReDim Preserve AlleleCounts(NPops - 1, NLoci - 1, intMaxNAlleles - 1)
            ReDim Preserve AlleleIDs(NLoci - 1, intMaxNAlleles - 1)
        End If
        mblnCalculatedAlleleFrequencies = False
        mblnCalculatedAlleleCountsGlobal = False
        mAlleleCountsToString = ""


    End Sub


    ''' <summary>
    ''' Frequency is count divided by sample size. Example: counts 3, 5 and 2 with size 10 give 0.3,
    ''' 0.5 and 0.2. Sample sizes must equal the sum of counts at each locus, or the sum check
    ''' raises error 9999.
    ''' </summary>
    Private Sub CalculateAlleleFrequencies()
        'This Sub calculates the allele frequencies based on input data and then
        'saves them as part of the structure of the relevant object.

        'Allocate memory for the data in the object
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim dblFreq As Double
        Dim dblTempTotal As Double

        ReDim mAlleleFrequencies(NPops - 1, NLoci - 1, MaxNAlleles - 1)
        For i = 0 To NPops - 1
            For j = 0 To NLoci - 1
                dblTempTotal = 0
                If mSampleSizes(i, j) > 0 Then
                    For k = 0 To NAlleles(j) - 1
                        dblFreq = mAlleleCounts(i, j, k) / mSampleSizes(i, j)
                        mAlleleFrequencies(i, j, k) = dblFreq
                        dblTempTotal = dblTempTotal + dblFreq
                    Next k
                Else
                    'allele counts should all be zero if sample size is zero.
                    For k = 0 To NAlleles(j) - 1
                        ' A sample size of zero with a nonzero count raises error 9999. Otherwise
                        ' the frequencies stay 0.
                        If mAlleleCounts(i, j, k) > 0 Then
                            Err.Raise(9999)
                        End If
                    Next k
                End If
                ' The check allows for rounding within 0.0001. A total of 0, meaning no data, is
                ' skipped.
                If dblTempTotal > 0 And dblTempTotal < 0.9999 Then
                    Err.Raise(9999, , "Object: AlleleCountsInPops" & vbCrLf & _
                        "Problem: Allele frequencies don't sum to 1.0.")
                End If
                If dblTempTotal > 0 And dblTempTotal > 1.0001 Then
                    Err.Raise(9999, , "Object: AlleleCountsInPops" & vbCrLf & _
                        "Problem: Allele frequencies don't sum to 1.0.")
                End If
            Next j
        Next i

        mblnCalculatedAlleleFrequencies = True

    End Sub

    ''' <summary>
    ''' H = (1 - sum p^2) * n / (n - 1). Example: two alleles at 0.5 with n = 10 give 0.556. This
    ''' reads mNAlleles directly, so NAlleles must already be filled. A sample size of 1 divides by
    ''' zero.
    ''' </summary>
    Function Hexp() As Double(,)
        'This method calculates the expected heterozygosity in each sample.
        Dim dblTemp(,) As Double
        ReDim dblTemp(NPops - 1, NLoci - 1)
        Dim i As Integer, j As Integer, k As Integer

        For i = 0 To NPops - 1
            For j = 0 To NLoci - 1
                dblTemp(i, j) = 1 'variance within locus set to this
                For k = 0 To mNAlleles(j) - 1
                    'sum p^2
                    dblTemp(i, j) -= AlleleFrequencies(i, j, k) ^ 2
                Next
                'apply correction to arrive at unbiased estimator
                dblTemp(i, j) *= SampleSizes(i, j) / (SampleSizes(i, j) - 1)
            Next
        Next
        Return dblTemp
    End Function

    ''' <summary>
    ''' This is an unweighted mean over every population-locus cell. Cells with sample size 0 add 0
    ''' but are still counted in the divisor.
    ''' </summary>
    Function HexpGlobal() As Double
        'This method calculates the global expected heterozygosity in each sample
        'and then takes the mean.
        Dim dblTemp As Double
        Dim dblSum As Double
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim intCount As Integer
        For i = 0 To NPops - 1
            For j = 0 To NLoci - 1
                dblTemp = 1 'variance within locus set to this
                For k = 0 To mNAlleles(j) - 1
                    'sum p^2
                    dblTemp -= AlleleFrequencies(i, j, k) ^ 2
                Next
                'apply correction to arrive at unbiased estimator
                dblTemp *= SampleSizes(i, j) / (SampleSizes(i, j) - 1)
                dblSum += dblTemp
                intCount += 1
            Next
        Next
        Return dblSum / intCount
    End Function

    ''' <summary>
    ''' Layout read: a line starting with "#" opens each population, and its second token is the
    ''' sample name. Each locus then has one line with the locus name followed by a count for each
    ''' allele column.
    ''' </summary>
    Function OpenSPAMBaseline(ByVal strPath As String) As Boolean
        'This function was built as an adapter to open the SPAM baseline file
        'before incorporating it into the new class hierarchy.

        'Specification version as at 2004.10.05.

        mAlleleCountsToString = ""

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim strLine() As String
        Dim strSampleNames() As String
        Dim intNLocusNames As Integer
        Dim blnSampleNamesSwitch As Boolean
        Dim strLocusNames() As String
        Dim intCount As Integer
        Dim intPopCounter As Integer
        Dim strTemp As String
        Dim strTemp2 As String
        Dim strSampleName As String
        Dim strLocusName As String
        Dim strAllele As String
        Dim blnOK As Boolean
        Dim intNLoci As Integer
        Dim intNAlleles() As Integer
        Dim intMaxNAlleles As Integer
        Dim strID As String
        Dim response As DialogResult

        If strPath = "" Then
            FileProcedures.Files_ReadArrayFromTextFileSelectedByUser("SPAM Files (*.*)|*.*", strPath, strLine, blnOK)
            If blnOK = False Then GoTo errorhandler
        End If

        If Not strPath = "" Then
            If Not FileProcedures.Files_ReadArrayFromFilePath((strPath), strLine) Then
                'error handled in procedure
                Return False
            End If
        End If

        strID = Strings.Strings_FileNameFromPath(strPath)

        Dim intMax As Integer = strLine.Length - 1

        For i = 0 To intMax 'lose whitespace from all lines
            strLine(i) = Trim(strLine(i))
        Next i

        ' NEXUS files are rejected here.
        If UCase(strLine(0)) = "#NEXUS" Then
            'nexus style file
            MsgBox(strPath & " appears to be a nexus file.")
            Return False
        End If


        'compute number of populations (intCount)
        For i = 0 To intMax
            If Left(strLine(i), 1) = "#" Then
                intCount += 1
            End If
        Next i

        'compute (and allocate memory for) population IDs
        ReDim strSampleNames(intCount - 1)
        If intCount = 0 Then
            MsgBox("No populations were found.")
            Return False
        End If

        'Reloop to put names in class
        For i = 0 To intMax
            If Left(strLine(i), 1) = "#" Then
                strTemp = strLine(i)
                Strings.Strings_GetNextString(strTemp, strTemp2, "SPACE", "TAB", "", "", "", "")
                Strings.Strings_GetNextString(strTemp, strSampleName, "SPACE", "TAB", "", "", "", "")
                strSampleNames(intPopCounter) = strSampleName
                intPopCounter += 1
            End If
        Next i

        'find out how many loci are in the file
        For i = 1 To intMax
            strTemp = strLine(i)
            If Not Left(strTemp, 1) = "#" Then
                intNLocusNames += 1
                intNLoci = intNLocusNames - 1
                Strings.Strings_GetNextString(strTemp, strLocusName, "SPACE", "TAB", "", "", "", "")
                ReDim Preserve strLocusNames(intNLoci)
                strLocusNames(intNLoci) = strLocusName
            End If
            If Left(strTemp, 1) = "#" Then
                Exit For
            End If
        Next i

        If intNLocusNames = 0 Then
            MsgBox("No loci were found.")
            Return False
        End If

        ReDim intNAlleles(intNLocusNames - 1)

        'loop through strLine for total AlleleCounts in samples
        i = 0
        For j = 0 To intNLocusNames - 1
            i += 1
            strTemp = strLine(i)
            'get locusname in strLocusName
            Strings.Strings_GetNextString(strTemp, strLocusName, "SPACE", "TAB", "", "", "", "")
            ' Column counts come from the first population. Every later population must have
            ' exactly that many tokens per locus, or reading stops.
            Do
                Strings.Strings_GetNextString(strTemp, strAllele, "SPACE", "TAB", "", "", "", "")
                intNAlleles(j) += 1
            Loop Until strTemp = ""
        Next j

        For j = 0 To intNLocusNames - 1
            If intNAlleles(j) > intMaxNAlleles Then intMaxNAlleles = intNAlleles(j)
        Next j

        Dim intAlleleCounts(,,) As Integer
        ReDim intAlleleCounts(intCount - 1, intNLocusNames - 1, intMaxNAlleles - 1)

        Dim intTotalAlleleCounts(,) As Integer
        ReDim intTotalAlleleCounts(intCount - 1, intNLocusNames - 1)

        'put allele counts & total countes in containers
        i = 0
        ' Each block is assumed to be one header followed by one line per locus, with no blank
        ' lines. The i += 1 after each block steps over the next header.
        For j = 0 To intCount - 1 'for each population
            For k = 0 To intNLocusNames - 1
                i += 1
                strTemp = strLine(i)
                Strings.Strings_GetNextString(strTemp, strLocusName, "SPACE", "TAB", "", "", "", "")
                If Not strLocusName = strLocusNames(k) Then
                    ' The question is asked once. After Yes, all later name mismatches are
                    ' accepted without asking.
                    If blnSampleNamesSwitch = False Then
                        response = MessageBox.Show("The locus names in " & strSampleNames(j) & " do not seem " & _
                                "to be in order. Locus " & strLocusName & " was found when " & _
                                strLocusNames(k) & " was expected." & vbCrLf & vbCrLf & _
                                "Should this program assume these " & _
                                "(and all subsequent mismatches) are the same loci and " & _
                                "continue?", "Problem reading SPAM baseline", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                        blnSampleNamesSwitch = True
                        If response = DialogResult.No Then GoTo errorhandler
                    End If
                End If
                For n As Integer = 0 To intNAlleles(k) - 1
                    Strings.Strings_GetNextString(strTemp, strAllele, "SPACE", "TAB", "", "", "", "")
                    If n < intNAlleles(k) - 1 And strTemp = "" Then
                        MsgBox("There doesn't seem to be enough data in sample & " & strSampleNames(j) & " at locus " & strLocusNames(k) & ".")
                        GoTo errorhandler
                    End If
                    ' CLng throws on a non-numeric count.
                    intAlleleCounts(j, k, n) = CLng(strAllele)
                    intTotalAlleleCounts(j, k) += CLng(strAllele)
                Next n
                If Not strTemp = "" Then
                    MsgBox("There seems to be extra data in sample & " & strSampleNames(j) & " at locus " & strLocusNames(k) & ".")
                    GoTo errorhandler
                End If

            Next k

            i += 1
        Next j

        With Me
            .mID = strID
            .mPopIDs = strSampleNames
            .mNPops = intCount
            .mNLoci = intNLocusNames
            .mLocusIDs = strLocusNames
            ' Sample sizes are the totals of the counts, so the frequencies sum to 1.
            .mSampleSizes = intTotalAlleleCounts
            .mAlleleCounts = intAlleleCounts
            .mMaxNAlleles = intMaxNAlleles
            ' NAlleles here counts columns, including columns that are zero in every sample.
            .mNAlleles = intNAlleles
            ' IDs and missing-data flags of earlier data are dropped, so the defaults are rebuilt.
            .mAlleleIDs = Nothing
            .mDataMissing = Nothing
            ' This runs last because sorting reads the fields set above.
            .SortAlleleIDs()
        End With

        Return True

' Falling through leaves the default return value, False.
errorhandler:
        'not necessary here

    End Function

    Function OpenGENEPOPFile(Optional ByVal strPath As String = "") As Boolean

        Dim C As New CGENEPOPGenotypes

        If Not C.ReadGENEPOPFile(strPath) Then GoTo errorhandler

        'sort out organisation
        With Me
            .mID = C.ID
            .mNLoci = C.NLoci
            .mLocusIDs = C.LocusIDs
            .mNPops = C.NPops
            .mPopIDs = C.PopIDs
            .mNAlleles = C.NAlleles
            .mAlleleCounts = C.AlleleCounts
            ' mblnCalculatedAlleleFrequencies is left as it was. While it is False, the first read
            ' of AlleleFrequencies recomputes from the copied counts.
            .mAlleleFrequencies = C.AlleleFrequencies
            .mAlleleIDs = C.AlleleIDs
            .mMaxNAlleles = C.MaxNAlleles
            .mSampleSizes = C.SampleSizes
            .mDataMissing = Nothing
            .mAlleleCountsToString = ""
        End With


        Return True

errorhandler:
        'handled by class
    End Function

    Property MaxNAlleles() As Integer
        Get
            ' Zero means the width has not been set. It is rebuilt from mNAlleles, which must
            ' already be filled.
            If mMaxNAlleles = 0 Then
                'this has been forced so we need to get it
                Dim i As Integer
                For i = 0 To NLoci - 1
                    If mNAlleles(i) > mMaxNAlleles Then mMaxNAlleles = mNAlleles(i)
                Next i
            End If
            MaxNAlleles = mMaxNAlleles
        End Get
        Set(ByVal Value As Integer)
            mMaxNAlleles = Value
        End Set
    End Property

    Sub SortAlleleIDs()
        'make sure that data is in numerical order so loops are controlled correctly
        'note: this means that later loci may not necessarily be fast - but what remains
        'needs to be reset anyway.

        'Question: What do we do about deeper hierarchies here?
        'Answer: need to take the lowest level and go through all pops with them.

        'if numeric, sort - this is the tricky bit
        Dim i As Integer
        Dim j As Integer

        Dim blnNumeric As Boolean 'has to be true to continue
        Dim intTempNLoci As Integer
        Dim intTempAlleles() As Integer
        Dim intTempAlleleIDs(,) As Integer

        With Me
            intTempNLoci = .mNLoci
            intTempAlleles = .NAlleles
            intTempAlleleIDs = .AlleleIDs
            blnNumeric = True
            For i = 0 To intTempNLoci - 1
                For j = 0 To intTempAlleles(i) - 1
                    ' The IDs are Integers, so IsNumeric is True for each of them and the integer
                    ' sort always runs.
                    If Not IsNumeric(intTempAlleleIDs(i, j)) Then
                        blnNumeric = False ' need to sort differently because alleles are letters?
                        Exit For
                    End If
                Next j
                If blnNumeric = False Then Exit For
            Next i
            If blnNumeric = True Then SortAlleleIDsIntegers()
        End With

    End Sub

    Private Sub SortAlleleIDsIntegers()
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim intPosition As Integer
        Dim intPositions() As Integer 'to rank alleles and hold the correct position
        Dim intNewAlleleIDs(,) As Integer
        Dim intNewAlleleCounts(,,) As Integer

        ' New arrays are filled so that the old counts are not overwritten while they are still
        ' being read.
        ReDim intNewAlleleIDs(NLoci - 1, MaxNAlleles - 1)
        ReDim intNewAlleleCounts(NPops - 1, NLoci - 1, MaxNAlleles - 1)

        For k = 0 To NLoci - 1
            ReDim intPositions(NAlleles(k) - 1)
            Dim intSorted(NAlleles(k) - 1) As Integer
            For i = 0 To NAlleles(k) - 1
                intSorted(i) = AlleleIDs(k, i)
                intPositions(i) = i
            Next i

            ' intPositions(i) is then read as the old slot of the allele now in slot i, so the
            ' sort must reorder both arrays together.
            Sorting.ParallelBubbleSort(intPositions, intSorted)

            'copy back in correct order
            For i = 0 To NAlleles(k) - 1 'for each allele
                intNewAlleleIDs(k, i) = intSorted(i)
            Next i
            For i = 0 To NAlleles(k) - 1 'for each allele
                For j = 0 To NPops - 1
                    intPosition = intPositions(i)
                    intNewAlleleCounts(j, k, i) = AlleleCounts(j, k, intPosition)
                Next j
            Next i

        Next k

        AlleleCounts = intNewAlleleCounts
        AlleleIDs = intNewAlleleIDs
        ' Slot order has changed, so cached frequencies and global counts no longer line up.
        mblnCalculatedAlleleFrequencies = False
        mblnCalculatedAlleleCountsGlobal = False
        mAlleleCountsToString = ""
    End Sub

    Private Sub SortAlleleIDsStrings()
        'The name of this property is a misnomer. If alleles are stored 
        'as characters, then they are sorted in their respective 
        'alphanumeric orders. This should include a test to find the lower
        'precedence - numbers or letters - and to make sure that numeric 
        'alleles are sorted as numbers and not characters. This routine 
        'needs work but is not required at this stage, since SORT A3 does 
        'not deal with character alleles.
    End Sub

    ''' <summary>
    ''' For each sample, the expected number of alleles in NGenes genes drawn without replacement
    ''' goes in NaPop. NuPop gets the expected number of alleles present in this sample and absent
    ''' from every other sample at the same size.
    ''' </summary>
    Sub AllelicRichnessSamples_Analytical(ByVal NGenes As Integer, _
        ByRef NaPop(,) As Double, ByRef NuPop(,) As Double, ByVal AcceptLargeN As Boolean)
        'Locus-for-locus allelic richness in each sample. This is determined first, then
        'explanaded out for the number (n) of genes specified using the methods described by
        'Dornelor (2004) Conservation Genetics.  
        'Technical parameters:
        'AcceptLargeN: Set to True if n comes out bigger than the sample size + 1 the program 
        '              would raise an error. Should be false for outputs as it could suggest to 
        '              the user that the data has fewer alleles than it actually has.
        '              If set to false, effectively either all alleles have more copies of n than
        '              the number of genotypes in the sample or none of them do - in which case
        '              they all drop out.
        NaPop = New Double(NPops - 1, NLoci - 1) {} 'no. alleles present....
        NuPop = New Double(NPops - 1, NLoci - 1) {} 'no. alleles (for NGenes) should be missing
        Dim dbl3DData(NPops - 1, NLoci - 1, MaxNAlleles - 1) As Double
        Dim i As Integer, j As Integer, k As Integer, l As Integer, m As Integer
        Dim nj As Integer 'number of genes in the jth sample
        Dim njx As Integer 'number of genes with the xth allele in the jth sample
        Dim Proby As Double 'used in explanation
        For i = 0 To NLoci - 1
            For j = 0 To NAlleles(i) - 1
                For k = 0 To NPops - 1
                    nj = SampleSizes(k, i)
                    njx = AlleleCounts(k, i, j)
                    ' A draw larger than the sample raises error 1001 unless AcceptLargeN is True.
                    If NGenes > nj Then
                        If AcceptLargeN = False Then
                            Err.Raise(1001, , "Trying to rarefact a sample of size " & CStr(NGenes) & " from a sample that has " & CStr(nj) & " genes it it.")
                        Else
                            'Running forward if AcceptLargeN is allowed to be true
                            If njx > 0 Then dbl3DData(k, i, j) = 0
                            If njx = 0 Then dbl3DData(k, i, j) = 1
                        End If
                        'is it present at all?
                    ElseIf nj - njx < NGenes Then
                        dbl3DData(k, i, j) = 0
                    Else ' if it is in the sample, how many would we expect to see????
                        ' dbl3DData holds the chance that the allele is absent from the draw.
                        ' Example: nj = 10, njx = 2, NGenes = 3 gives (8/10)(7/9)(6/8) = 0.467, so
                        ' the allele adds 0.533 to NaPop.
                        dbl3DData(k, i, j) = 1 'start at 1 and just reduce...
                        For l = 0 To NGenes - 1
                            'sample NGenes without replacement from sample of nj genes with njx
                            dbl3DData(k, i, j) = dbl3DData(k, i, j) * ((nj - njx - l) / (nj - l))
                        Next l
                    End If
                Next k
            Next j
        Next i
        'number of alleles that should be present
        For i = 0 To NPops - 1
            For j = 0 To NLoci - 1
                For k = 0 To NAlleles(j) - 1
                    NaPop(i, j) += (1 - dbl3DData(i, j, k))
                Next k
            Next j
        Next i
        'number of alleles (for NGenes) missing
        For i = 0 To NPops - 1
            For j = 0 To NLoci - 1
                For k = 0 To NAlleles(j) - 1
                    ' Proby is the chance that the allele is absent from every other sample.
                    ' Multiplying by presence here gives this sample's share of alleles found only
                    ' in it.
                    Proby = 1
                    For m = 0 To NPops - 1
                        If Not m = i Then Proby = Proby * dbl3DData(m, j, k)
                    Next m
                    NuPop(i, j) += (1 - dbl3DData(i, j, k)) * Proby
                Next k
            Next j
        Next i
    End Sub

    Sub AllelicRichnessSamples_Simulate(ByVal NGenes As Integer, ByRef NaPop(,) As Double, _
        ByRef NuPop(,) As Double)
        'Allelic Richness is the expected number of alleles found in a given
        'sample of genes. So the allelic richness of a sample of 50 genes
        '(assuming there are enough genes) is the expected number of alleles
        'found in those 50 genes.
        'This is conceptually more difficult than finding the local richness of
        'a population which has no such rules relating to a fixed sample size.

        'The object is to be able to display the data as required in the local
        'procedure and pass it on for saving and analysis.

        'There are two possible approaches to solving the problem. One is an
        'analtic solution though this is difficult to set up and troubling to solve.
        'The other is to increase the sample size by one at a time and resimulate.
        'Possibly the easiest method to code

        'Need to find appropriate richness for all samples.
        'Need a boolean structure to hold the data. This needs then only record the
        'simulated data each time...the thing is that some loci and/or populations may have
        'more alleles.
        'So we need an array of all 3D for all pops, for each locus, each allele up to nAlleles.
        'However this should in fact reset every time for each simulation.
        'Thereafter we need to convert it into the three sets of variables here.
        'Also need to trim samples to the size of the smallest sample over all loci as any
        'sample with less than this is critcally small.
        '############################################Zone 1

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer

        'NaPop should contain the sum of all alleles markers in 3D.
        'Set up alleles markers so that they can be modifies as alleles are removed in random samples

        Dim bln3D(,,) As Boolean
        ReDim bln3D(NPops - 1, NLoci - 1, MaxNAlleles - 1)

        'These are already in the class and could in fact be accessed by other procedures.
        ReDim NaPop(NPops - 1, NLoci - 1)


        '#######################################################################Zone 1

        '#######################################################################Zone 2
        '############ Loop for all simulations

        Dim intSimulations As Integer
        ' NaPop accumulates presence over 1000 resamplings and is then divided into a mean.
        intSimulations = 1000

        Dim intSimulation As Integer
        Dim intAlleleCountsTemp() As Integer 'Holds temp allele counts removes each sample for rarefaction.
        Dim intSampledGenes() As Integer
        For intSimulation = 1 To intSimulations

            'reset alleles markers
            bln3D = New Boolean(NPops - 1, NLoci - 1, MaxNAlleles - 1) {}

            'resample each locus w/o Replacement.
            For i = 0 To NPops - 1
                For j = 0 To NLoci - 1
                    'Take the allele count out and transfer to tempCounts
                    'set up temp array to hold all counts then resample.
                    'need to do something here about total sample size because
                    'this changes as counts are removed from the temp array
                    ReDim intAlleleCountsTemp(NAlleles(j) - 1)
                    For k = 0 To NAlleles(j) - 1
                        intAlleleCountsTemp(k) = AlleleCounts(i, j, k)
                    Next k
                    'now resample
                    intSampledGenes = SampleWithoutReplacement(NGenes, intAlleleCountsTemp)
                    For k = 0 To NAlleles(j) - 1
                        'For each allele, test if there are any present
                        'for simulation should be no repeats where intSampled > 0
                        If intSampledGenes(k) > 0 Then 'allele is present
                            bln3D(i, j, k) = True
                        End If
                    Next k
                Next j
            Next i

            '############ Add data to 3D Richness array

            For i = 0 To NPops - 1
                For j = 0 To NLoci - 1
                    For k = 0 To NAlleles(j) - 1
                        If bln3D(i, j, k) = True Then
                            NaPop(i, j) += 1
                        End If
                    Next k
                Next j
            Next i
            '#######################################################################Zone 2
        Next intSimulation
        '##################################################################################

        '#######################################################################Zone 3
        '##################### Generate 2D summary table with averages.

        For i = 0 To NPops - 1
            For j = 0 To NLoci - 1
                NaPop(i, j) = NaPop(i, j) / intSimulations
            Next j
        Next i
        '###################################################################### Zone 3

    End Sub

    ''' <summary>
    ''' Draws Ns gene copies without replacement from a pool with NcSample(i) copies of category i,
    ''' and returns how many copies of each category were drawn. Ns must not exceed the total count
    ''' in NcSample.
    ''' </summary>
    Function SampleWithoutReplacement(ByVal Ns As Integer, ByVal NcSample() As Integer) As Integer()
        'Ns is the number of elements in the sample.
        'NCSample is the population from which to sample

        Dim N As Integer 'number of distinct elements (columns)
        Dim NTotal As Integer 'total number of elements
        Dim Nc() As Integer 'array holding the number of alleles for each column
        Dim intSampled() As Integer 'array holding how often each has been selected
        Dim i As Integer
        Dim j As Integer

        N = NcSample.Length
        ReDim Nc(N - 1)
        ReDim intSampled(N - 1)

        For i = 0 To N - 1
            NTotal += NcSample(i)
            ' A ByVal array still refers to the caller's array, so the counts are copied here and
            ' the caller's counts are not decremented by the draws.
            Nc(i) = NcSample(i)
        Next i
        For i = 1 To Ns

            'generate random number between 1 and NTotal (inclusive)
            Dim intTemp As Integer
            intTemp = RandomNumbers.RandomInteger(1, NTotal)

            'compare to each number of samples in order.
            Dim intCounter As Integer
            intCounter = 0 'reset subject counter
            ' Walks the running total to find the category holding the drawn copy. Example: with
            ' counts {2, 3} a draw of 4 passes 2 and then reaches 5, so category 1 is chosen.
            For j = 0 To N - 1
                intCounter += Nc(j)
                If intCounter >= intTemp Then
                    'allele chosen
                    NTotal -= 1
                    'reduce population
                    Nc(j) -= 1
                    intSampled(j) += 1
                    Exit For
                End If
            Next j

            'continue until all alleles chosen/resampled.
        Next i

        Return intSampled
    End Function

    Function RandomlySelectAllele(ByVal pop As Integer, ByVal locus As Integer) As Integer
        'returns an integer indicating which allele corresponds to a randomnly
        'selected piece of DNA.

        Dim intDrawn As Integer
        Dim i As Integer

        ' Picks one gene copy uniformly, so each allele is chosen in proportion to its count.
        ' Error 9999 is raised if the counts sum to less than the sample size.
        intDrawn = RandomNumbers.RandomInteger(1, SampleSizes(pop, locus))
        Dim intCounter As Integer
        For i = 0 To NAlleles(locus) - 1
            intCounter += AlleleCounts(pop, locus, i)
            If intCounter >= intDrawn Then
                Return i
            End If
        Next i
        Err.Raise(9999)

    End Function

    Function NumberAllelesInSamples() As Integer(,)
        'returns the number of alleles found in each sample.

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim S(,) As Integer

        ReDim S(NPops - 1, NLoci - 1)
        'This should really use the useful trick if you have details of 
        'the maximum number of alleles present at any locus over all 
        'pops then it's simpler to just count all the alleles present
        'once using clsALC.NAlleles
        For i = 0 To NPops - 1
            For j = 0 To NLoci - 1
                For k = 0 To NAlleles(j) - 1
                    If AlleleCounts(i, j, k) > 0 Then
                        S(i, j) += 1
                    End If
                Next k
            Next j
        Next i
        Return S

    End Function

    Function NumberAllelesInTaxa() As Integer(,,)
        'allelic richness in taxa.

        Dim i As Integer 'pop
        Dim J As Integer 'locus
        Dim K As Integer 'allele
        Dim L As Integer 'level of hierarchy
        Dim M As Integer 'taxon counter
        Dim intPop As Integer

        ' A hierarchy must be opened first with OpenHierarchyFile. Without one, error 9999 is
        ' raised.
        If Not HierarchyPresent = True Then Err.Raise(9999)
        If Me.Hierarchy Is Nothing Then Err.Raise(9999)
        With Me.Hierarchy


            Dim blnInTaxon(,,,) As Boolean
            ' Taxon indices are stored in the population dimension, so no level may hold more taxa
            ' than there are populations.
            ReDim blnInTaxon(.NLevels - 1, NPops - 1, mNLoci - 1, MaxNAlleles - 1)
            Dim Na(,,) As Integer
            ReDim Na(.NLevels - 1, mNPops - 1, mNLoci - 1)

            For i = 0 To NPops - 1 'For population for each allele...
                For J = 0 To mNLoci - 1
                    For K = 0 To NAlleles(J) - 1
                        If AlleleCounts(i, J, K) > 0 Then
                            '... find the status at each of the levels
                            For L = 0 To .NLevels - 1
                                'Get the container index for the population
                                intPop = .Containers(0, i, L)
                                'Set blnInTaxon(L)=True to add up later.
                                blnInTaxon(L, intPop, J, K) = True
                            Next L
                        End If
                    Next K
                Next J
            Next i

            For L = 0 To .NLevels - 1
                For M = 0 To .NTaxaInLevel(L) - 1
                    For J = 0 To NLoci - 1
                        For K = 0 To NAlleles(J) - 1
                            'Add it if it's present
                            If blnInTaxon(L, M, J, K) = True Then
                                Na(L, M, J) += 1
                            End If
                        Next K
                    Next J
                Next M
            Next L

            Return Na

        End With
    End Function

End Class
