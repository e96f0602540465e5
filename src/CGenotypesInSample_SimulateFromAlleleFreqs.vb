''' <summary>
''' Simulates a diploid sample with equally frequent alleles at every locus and tallies allele
''' counts and frequencies per locus.
''' </summary>
Public Class CGenotypesInSample_SimulateFromAlleleFreqs

#Region "Variable declarations"

    '-----------------------------------------------------------------------------
    'mmNLoci = number of loci
    'mmNInds = sample's size
    'mmNAlleles = number of alleles for every locus
    '-----------------------------------------------------------------------------
    Private mNLoci As Integer
    Private mNInds As Integer
    Private mLocusIDs() As String '(NLoci)
    Private mIndIDs() As String '(NInds)
    Private mNAlleles() As Integer '(NLoci)
    Private mAlleleIDs(,) As String '(NLoci, NAlleles)
    Private mAlleleFrequencies(,) As Double '(NLoci, NAlleles)
    Private mAlleleCounts(,) As Integer '(NLoci, NAlleles)
    Private mGenotypes(,,) As Integer '(NInds,NLoci,2)
    Private mMaxNAlleles As Integer
    Private mSampleSizes() As Integer '(NLoci)
#End Region

    Public ReadOnly Property NLoci() As Integer
        Get
            Return mNLoci
        End Get
    End Property
    Public ReadOnly Property LocusIDs() As String()
        Get
            Return mLocusIDs
        End Get
    End Property
    Public ReadOnly Property Genotypes() As Integer(,,)
        Get
            Return mGenotypes
        End Get
    End Property
    Public ReadOnly Property AlleleCounts() As Integer(,)
        Get
            Return mAlleleCounts
        End Get
    End Property
    Public ReadOnly Property SampleSizes() As Integer()
        Get
            Return mSampleSizes
        End Get
    End Property
    Public ReadOnly Property AlleleFrequencies() As Double(,)
        Get
            Return mAlleleFrequencies
        End Get
    End Property
    Public ReadOnly Property IndIDs() As String()
        Get
            Return mIndIDs
        End Get
    End Property
    Public ReadOnly Property AlleleIDs() As String(,)
        Get
            Return mAlleleIDs
        End Get
    End Property
    Public ReadOnly Property MaxNAlleles() As Integer
        Get
            Return mMaxNAlleles
        End Get
    End Property

    Public ReadOnly Property NAlleles() As Integer()
        Get
            Return mNAlleles
        End Get
    End Property

    ''' <summary>
    ''' Argument order is individuals, loci, alleles, while SimulateGenotypes takes loci,
    ''' individuals, alleles. Every locus keeps all mmNa alleles, and any allele never drawn gets
    ''' count and frequency 0.
    ''' </summary>
    Public Sub SimulateGenotypes_EquiFrequentAlleles(ByVal mmNInds As Integer, _
                              ByVal mmNLoci As Integer, ByVal mmNa As Integer)

        'This subroutine simulates genotypes for each locus for fixed number of alleles for all loci

        Dim ur As Integer 'allele ur drawn from distribution table
        Dim ue As Integer 'allele ue drawn from distribution table
        Dim i, j As Integer

        mGenotypes = New Integer(mmNInds - 1, mmNLoci - 1, 1) {}
        'array with diploid genotype for every individual in every locus
        mAlleleFrequencies = New Double(mmNLoci - 1, mmNa - 1) {}
        'array with allele frequency for every locus
        mAlleleCounts = New Integer(mmNLoci - 1, mmNa - 1) {}
        'array with number of alleles in every locus calculated
        ReDim mSampleSizes(mmNLoci - 1) 'array with number of individuals in every locus calculated
        ReDim mIndIDs(mmNInds - 1) 'array with IDs for every individual
        ReDim mLocusIDs(mmNLoci - 1) 'array with IDs for loci
        ReDim mNAlleles(mmNLoci - 1)
        ReDim mAlleleIDs(mmNLoci - 1, mmNa - 1)

        'Identify individuals (by name)

        For i = 0 To mmNInds - 1
            mIndIDs(i) = "Ind" & i + 1
        Next

        'Identify loci (by name)

        For j = 0 To mmNLoci - 1
            mLocusIDs(j) = "Locus" & j + 1
        Next

        'Fixing total number of alleles for every locus

        For j = 0 To mmNLoci - 1
            Me.NAlleles(j) = mmNa
        Next

        'And max number of alleles for all loci

        mMaxNAlleles = mmNa

        'Identyfing alleles (by names)

        For j = 0 To mmNLoci - 1
            For i = 0 To mmNa - 1
                mAlleleIDs(j, i) = "A" & i + 1
            Next i
        Next j

        ' ---------- Initialisation ----------
        ' ------ Setting all sample sizes to 2*mmNInds-------- 

        For j = 0 To mmNLoci - 1
            ' No genotype is missing here, so every locus has 2·mmNInds allele copies.
            mSampleSizes(j) = 2 * mmNInds
        Next

        ' ------- Drawing alleles for arrays with allele and locus counts -------

        For i = 0 To mmNInds - 1
            For j = 0 To mmNLoci - 1
                ur = RandomInteger(0, mmNa - 1)
                ue = RandomInteger(0, mmNa - 1)
                mGenotypes(i, j, 0) = ur
                mGenotypes(i, j, 1) = ue

                mAlleleCounts(j, ur) = mAlleleCounts(j, ur) + 1
                mAlleleCounts(j, ue) = mAlleleCounts(j, ue) + 1
            Next
        Next

        ' ----------- Calculating allele frequencies -------
        For j = 0 To mmNLoci - 1
            For i = 0 To mmNa - 1
                ' Frequency is count over allele copies: 50 copies among 100 individuals gives
                ' 0.25.
                mAlleleFrequencies(j, i) = mAlleleCounts(j, i) / (2 * mmNInds)
            Next
        Next

        ' NLoci and NInds change only here, so until this point the properties still return their
        ' previous values.
        With Me
            .mNLoci = mmNLoci
            .mNInds = mmNInds
        End With
    End Sub


    ''' <summary>
    ''' Draws alleles with equal frequency, then renumbers each locus so that only alleles actually
    ''' seen get indices 0 to NAlleles(j) - 1.
    ''' </summary>
    Public Sub SimulateGenotypes(ByVal mmNLoci As Integer, ByVal mmNInds As Integer, ByVal mmNAlleles As Integer)

        mNLoci = mmNLoci  'number of loci
        mNInds = mmNInds  'sample's size
        mMaxNAlleles = 0

        Dim ur As Integer 'allele ur drawn from distribution table
        Dim ue As Integer 'allele ue drawn from distribution table
        Dim AlleleSeen() As Boolean 'raw alleles already seen at this locus
        Dim j As Integer
        Dim i As Integer
        Dim NewIndex() As Integer
        Dim AlleleFreq(mmNAlleles - 1) As Double

        ' Redimensioning mNAlleles resets its counts to 0, which the distinct-allele counting
        ' below relies on.
        ReDim mGenotypes(mNInds - 1, mNLoci - 1, 1)
        'array with diploid genotype for every individual in every locus
        ReDim mNAlleles(mNLoci - 1)
        'array with number of alleles in every locus
        ReDim mIndIDs(mNInds - 1)
        'array with IDs for every individual
        ReDim mLocusIDs(mNLoci - 1)
        'array with IDs for loci
        ReDim mSampleSizes(mNLoci - 1)
        ReDim mAlleleIDs(mNLoci - 1, mmNAlleles - 1)


        'Identify individuals (by name)

        For i = 0 To mNInds - 1
            IndIDs(i) = "Ind" & i + 1
        Next

        'Identify loci (by name)

        For i = 0 To mNLoci - 1
            LocusIDs(i) = "Locus" & i + 1
        Next


        'Make a list of allele frequencies So that all alleles have equal frequency

        For i = 0 To mmNAlleles - 1
            AlleleFreq(i) = 1 / mmNAlleles

        Next

        'draw alleles and count the number of alleles for every locus

        For j = 0 To mNLoci - 1
            For i = 0 To mNInds - 1
                mGenotypes(i, j, 0) = RandomNumberDistribution(AlleleFreq)
                mGenotypes(i, j, 1) = RandomNumberDistribution(AlleleFreq)
            Next


            ' Fresh for each locus: AlleleSeen marks raw alleles already seen, and NewIndex maps each
            ' raw allele to its new index.
            ReDim NewIndex(mmNAlleles - 1)
            ReDim AlleleSeen(mmNAlleles - 1)

            For i = 0 To mNInds - 1

                ur = mGenotypes(i, j, 0)
                ue = mGenotypes(i, j, 1)
                ' New indices follow the order of first appearance: if the first individual is raw
                ' 3/1, then 3 becomes 0 and 1 becomes 1.
                If Not (AlleleSeen(ur)) Then
                    AlleleSeen(ur) = True
                    NAlleles(j) = NAlleles(j) + 1
                    NewIndex(ur) = NAlleles(j) - 1
                    mAlleleIDs(j, NewIndex(ur)) = "A" & ur + 1
                End If
                If Not (AlleleSeen(ue)) Then
                    AlleleSeen(ue) = True
                    NAlleles(j) = NAlleles(j) + 1
                    NewIndex(ue) = NAlleles(j) - 1
                    mAlleleIDs(j, NewIndex(ue)) = "A" & ue + 1
                End If

                mGenotypes(i, j, 0) = NewIndex(ur)
                mGenotypes(i, j, 1) = NewIndex(ue)
            Next


            ' mMaxNAlleles starts at 0 for each simulation and ends as the largest count over its
            ' loci. The count and frequency arrays are sized from it.
            If NAlleles(j) > mMaxNAlleles Then mMaxNAlleles = NAlleles(j)
            ' No genotype is missing here, so every locus has 2·NInds allele copies.
            mSampleSizes(j) = 2 * mNInds
        Next
        ReDim Preserve mAlleleIDs(mNLoci - 1, MaxNAlleles - 1)

        'Calculate allele frequencies for every locus
        ReDim mAlleleCounts(mNLoci - 1, MaxNAlleles - 1)
        'array with number of alleles in every locus
        ReDim mAlleleFrequencies(mNLoci - 1, MaxNAlleles - 1)
        'array with allele frequency for every locus


        For j = 0 To mNLoci - 1
            For i = 0 To mNInds - 1
                ur = mGenotypes(i, j, 0)
                ue = mGenotypes(i, j, 1)
                mAlleleCounts(j, ur) = mAlleleCounts(j, ur) + 1
                mAlleleCounts(j, ue) = mAlleleCounts(j, ue) + 1
            Next

        Next

        For j = 0 To mNLoci - 1
            For i = 0 To mNAlleles(j) - 1
                ' Frequency of each renumbered allele over the 2·NInds copies at the locus.
                mAlleleFrequencies(j, i) = mAlleleCounts(j, i) / (2 * mNInds)
            Next
        Next

    End Sub
End Class
