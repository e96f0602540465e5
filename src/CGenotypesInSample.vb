' Holds diploid genotypes for one sample as allele indices per individual, locus and copy, with -1
' for a missing copy, and derives summaries from them. Data come from one population of GENEPOP
' data or from one of four simulations: two-parent families, random mating, Poisson-sized
' monogamous families, or independent draws. All of these call ClearData before storing, then set
' the genotypes and the counts of individuals, loci and alleles. Counts, frequencies, sample
' sizes, genotype counts, allele IDs and NAlleles are computed on first read and cached until
' ClearData or ClearGenotypes discards them. The heterozygosity figures, the permutation
' Hardy-Weinberg test and the text and GENEPOP writers build on these values and expect allele
' indices to run from 0 to below MaxNAlleles.
Imports System.Windows.Forms

Public Class CGenotypesInSample
    Inherits CGenotypeData

    ''' <summary>
    ''' Indexed (individual, locus, copy) with copy 0 or 1. Each entry is an allele index from 0
    ''' upward, or -1 for a missing allele, and the counting methods use it directly as an index
    ''' into arrays sized by MaxNAlleles.
    ''' </summary>
    Public mGenotypes(,,) As Integer
    Public SampleIDs() As String 'Must be dimensioned by cGenotypesInPopn.NInds(Popn)
    ''' <summary>
    ''' Zero means unknown: the NInds property then takes the count from the first dimension of
    ''' Genotypes. Simulations and readers set it directly.
    ''' </summary>
    Public mNInds As Integer

    ''' <summary>
    ''' Indexed (locus, allele). It stays Nothing until AlleleFrequencies, AlleleCounts or
    ''' SampleSizes triggers CalculateCountsFrequenciesSampleSizes, and is then reused until
    ''' ClearData or ClearGenotypes sets it back to Nothing.
    ''' </summary>
    Private mAlleleFrequencies(,) As Double
    Public AlleleFrequenciesParametric(,) As Double 'created by functions that simulate genotypes or drift and possibly also store the allele frequencies this was based on; parameteric allele frequencies in a simulated population, or allele freqs of parents in pop
    Public AlleleFrequenciesParents(,) As Double 'as above, but used just for parents in monog. and cloning populations
    Private mAlleleCounts(,) As Integer
    ''' <summary>
    ''' CalculateCountsFrequenciesSampleSizes adds one per non-missing allele copy, so an individual
    ''' typed at both copies adds 2; the GENEPOP readers copy the reader's own per-locus values
    ''' instead.
    ''' </summary>
    Private mSampleSizes() As Integer 'stores the the number of individuals with non-missing data per locus
    Private mLocusIDsEqualLength() As String 'IDs for the loci in 'LocusIDs' padded to be the same length
    ''' <summary>
    ''' Filled by the random-mating and monogamous simulations as (offspring, offspring): 1 on the
    ''' diagonal, plus 0.25 for a shared mother and 0.25 for a shared father, so full sibs get 0.5
    ''' and half sibs 0.25.
    ''' </summary>
    Private mRelatednessParametric(,) As Double 'relatedness of individuals in a simulated population, calculated parametrically

    ''' <summary>
    ''' Indexed (locus, lower allele, higher allele); only the upper triangle, diagonal included, is
    ''' ever incremented.
    ''' </summary>
    Private mGenotypeCounts(,,) As Integer

    Public ReadOnly Property GenotypeCounts() As Integer(,,)
        Get
            ' Built once on first read. ClearData resets it but ClearGenotypes and the Genotypes
            ' setter do not, so genotype changes made after the first read show up only after
            ' ClearData runs.
            If mGenotypeCounts Is Nothing Then
                Me.CountGenotypes()
            End If
            Return mGenotypeCounts
        End Get
    End Property

    ''' <summary>
    ''' Permutation test of Hardy-Weinberg fit at each locus. The observed U statistic is compared
    ''' with the U statistic after NRandomizations shuffles of all allele copies among individuals.
    ''' Values at least as large are counted, ties included. For example, 37 of 1000 shuffles
    ''' reaching the observed value gives 0.037.
    ''' </summary>
    Public Function HWTestPValuesRoussetRaymond(ByVal NRandomizations As Double) As Double()
        'UStat
        Dim PValues(NLoci - 1) As Double
        ' Alleles are interleaved at 2i and 2i+1, so after a shuffle each consecutive pair forms a
        ' new random genotype while the allele counts at the locus stay the same.
        Dim GenotypeList(2 * NInds - 1) As Integer
        Dim Locus As Integer
        Dim i As Integer

        For Locus = 0 To NLoci - 1 'Locus

            For i = 0 To NInds - 1
                ' The list is refilled completely for each locus, so shuffles done for the
                ' previous locus do not carry over.
                GenotypeList(2 * i) = Genotypes(i, Locus, 0)
                GenotypeList(2 * i + 1) = Genotypes(i, Locus, 1)
            Next i


            Dim Ustat1 As Double
            Dim UstatRand As Double
            ' UStat divides by AlleleFrequencies, which come from the stored Genotypes and not
            ' from the shuffled list. Shuffling keeps allele counts, so the same frequencies apply
            ' to every permutation.
            Ustat1 = UStat(Locus, GenotypeList)
            For i = 1 To NRandomizations
                Call RandomNumbers.RandomizeArray(GenotypeList)

                UstatRand = UStat(Locus, GenotypeList)
                ' The >= comparison counts ties as at least as extreme as the observed value.
                If UstatRand >= Ustat1 Then
                    PValues(Locus) = PValues(Locus) + 1
                End If

            Next i

            ' With NRandomizations of zero this is 0/0, and the p-value is NaN.
            PValues(Locus) = PValues(Locus) / NRandomizations
        Next Locus

        Return PValues
    End Function

    ''' <summary>
    ''' Sums 1/p over homozygous individuals, where p is that allele's frequency at the locus.
    ''' Heterozygotes and individuals with a missing copy add nothing. For example, two homozygotes
    ''' for an allele of frequency 0.25 give 4 + 4 = 8. The list is read but not changed, and since
    ''' no return type is declared the Double comes back as Object.
    ''' </summary>
    Public Function UStat(ByVal locus As Integer, ByRef GenotypeList() As Integer) 'calculate u statistics for a single locus using the 'GenotypeList' array, i.e. with alleles numbered from 0 to (NAlleles-1).
        'U statistics
        Dim Total As Double
        Dim Allele1, Allele2 As Integer
        Dim indiv As Integer

        For indiv = 0 To NInds - 1
            'get the genotype
            Allele1 = GenotypeList(2 * indiv)
            Allele2 = GenotypeList(2 * indiv + 1)

            'skip missing alleles
            If Allele1 = -1 Then GoTo skip
            If Allele2 = -1 Then GoTo skip
            If Allele1 = Allele2 Then
                'only if matching genotype
                Total = Total + 1.0 / Me.AlleleFrequencies(locus, Allele1)

            End If
skip:
        Next indiv

        Return Total

    End Function


    ''' <summary>
    ''' Builds one block per locus: a line with the locus ID, then one line per unordered genotype
    ''' with allele1 &lt;= allele2 (the same triangle CountGenotypes fills), then a ?/? line. No
    ''' return type is declared, so the String comes back as Object.
    ''' </summary>
    Public Function GenotypeCountsToString()
        Dim str As String
        Dim locus As Integer
        Dim allele1, allele2 As Integer
        Dim ind As Integer
        Dim indiv As Integer


        For locus = 0 To NLoci - 1
            str = str & Me.LocusIDs(locus) & vbNewLine
            For allele1 = 0 To NAlleles(locus) - 1
                For allele2 = allele1 To NAlleles(locus) - 1
                    ' Genotypes are labelled with AlleleIDs, so with the default IDs allele index
                    ' 0 prints as 1. GenotypeCounts is computed on its first read inside this
                    ' loop.
                    str = str & AlleleIDs(locus, allele1) & "/" & AlleleIDs(locus, allele2) & vbTab & GenotypeCounts(locus, allele1, allele2) & vbNewLine
                Next allele2
            Next allele1
            'now do missing genotypes
            ind = 0
            For indiv = 0 To NInds - 1
                allele1 = Genotypes(indiv, locus, 0)
                allele2 = Genotypes(indiv, locus, 1)

                ' Only individuals missing both copies count toward the ?/? line.
                If allele1 = -1 And allele2 = -1 Then
                    ind = ind + 1
                End If
            Next indiv
            str = str & "?/?" & vbTab & ind & vbNewLine
        Next locus

        Return str

    End Function

    ''' <summary>
    ''' Tallies each individual's genotype at each locus into mGenotypeCounts, ordering the two
    ''' alleles so that 3/1 and 1/3 both land in (locus, 1, 3). The array is redimensioned first,
    ''' which discards any earlier counts.
    ''' </summary>
    Public Sub CountGenotypes()
        Dim locus, i As Integer
        Dim Allele1, Allele2 As Integer
        ReDim mGenotypeCounts(NLoci - 1, MaxNAlleles - 1, MaxNAlleles - 1)


        For locus = 0 To NLoci - 1
            For i = 0 To NInds - 1
                Allele1 = Genotypes(i, locus, 0)
                Allele2 = Genotypes(i, locus, 1)

                ' Sorting happens before the missing check, so a -1 moves into Allele1. The next
                ' test then rejects the genotype whichever copy was missing.
                If Allele1 > Allele2 Then
                    Call Sorting.SwapIntegers(Allele1, Allele2)
                End If

                If Allele1 <> -1 And Allele2 <> -1 Then
                    mGenotypeCounts(locus, Allele1, Allele2) = mGenotypeCounts(locus, Allele1, Allele2) + 1
                End If

            Next i
        Next locus
    End Sub

    ''' <summary>
    ''' Lays out NFamilies families in consecutive blocks of FamilySize rows: a parent labelled F at
    ''' Family*FamilySize, one labelled M on the next row, then FamilySize - 2 offspring. With
    ''' FamilySize 5, the second family (Family = 1) fills rows 5 (F2), 6 (M2) and 7 to 9 (2.1 to
    ''' 2.3).
    ''' </summary>
    Public Sub SimulateGenotypes_Families(ByVal NFamilies As Integer, ByVal FamilySize As Integer, ByVal Nl As Integer, ByVal Na As Integer)
        Dim locus As Integer
        Dim i As Integer
        Dim AlleleFromMother, AlleleFromFather As Integer
        Dim PopSize As Integer
        Dim c, NOffspring As Integer
        Dim FamNo As Integer
        Dim Sex1, Sex2 As Integer
        ' ClearData sets Genotypes and SampleIDs to Nothing, so it must run before the arrays
        ' below are redimensioned.
        ClearData()
        ReDim Genotypes(NFamilies * FamilySize - 1, Nl - 1, 1)
        Dim Alleles() As Double
        Dim Allele1, Allele2, Allele3, Allele4 As Integer
        Dim Family As Integer

        ' Each family has two parent rows, so a FamilySize of 2 gives parents only.
        NOffspring = FamilySize - 2 'do not include the parents
        PopSize = FamilySize * NFamilies

        ReDim AlleleFrequenciesParametric(Nl - 1, Na - 1)
        ReDim SampleIDs(PopSize - 1)
        For Family = 0 To NFamilies - 1
            FamNo = Family * FamilySize
            Sex1 = FamNo
            Sex2 = Sex1 + 1
            SampleIDs(Sex1) = "F" & Family + 1
            SampleIDs(Sex2) = "M" & Family + 1
            For c = 1 To NOffspring
                i = Sex2 + c
                SampleIDs(i) = Family + 1 & "." & c
            Next c
        Next Family

        For locus = 0 To Nl - 1
            ' A fresh frequency set of Na values is drawn for every locus, and each
            ' RandomNumberDistribution result from it is used as an allele index.
            Alleles = BrokenStickNumbers(Na)
            For i = 0 To Na - 1
                AlleleFrequenciesParametric(locus, i) = Alleles(i)
            Next i

            For Family = 0 To NFamilies - 1
                FamNo = Family * FamilySize
                Sex1 = FamNo
                Sex2 = Sex1 + 1

                'parent 1
                Allele1 = RandomNumberDistribution(Alleles)
                Allele2 = RandomNumberDistribution(Alleles)
                'parent 2
                Allele3 = RandomNumberDistribution(Alleles)
                Allele4 = RandomNumberDistribution(Alleles)

                Genotypes(Sex1, locus, 0) = Allele1
                Genotypes(Sex1, locus, 1) = Allele2
                Genotypes(Sex2, locus, 0) = Allele3
                Genotypes(Sex2, locus, 1) = Allele4

                'Offspring
                For c = 1 To NOffspring
                    i = Sex2 + c
                    ' Each offspring takes one of the first parent's copies and one of the second
                    ' parent's, each with chance 0.5, and stores the first parent's allele in copy
                    ' 0.
                    If RandomDouble() < 0.5 Then
                        AlleleFromMother = Allele1
                    Else
                        AlleleFromMother = Allele2
                    End If

                    If RandomDouble() < 0.5 Then
                        AlleleFromFather = Allele3
                    Else
                        AlleleFromFather = Allele4
                    End If

                    Genotypes(i, locus, 0) = AlleleFromMother
                    Genotypes(i, locus, 1) = AlleleFromFather

                Next c
            Next Family
        Next locus

        ' Every locus is given Na alleles even if some were never drawn. MaxNAlleles and mNInds
        ' are set directly, so the lazy properties do not recompute them.
        ReDim NAlleles(Nl - 1)
        For locus = 0 To Nl - 1
            NAlleles(locus) = Na
        Next locus

        mNLoci = Nl
        MaxNAlleles = Na
        mNInds = PopSize
    End Sub

    ''' <summary>
    ''' Simulates NOffspring individuals by random mating; the offspring, not the parents, become
    ''' the sample. RandomInteger(0, NFemales - 1) and RandomInteger(0, NMales - 1) pick each
    ''' offspring's parents. Parent genotypes are drawn per locus from broken-stick frequencies,
    ''' each offspring inherits one random copy from each parent, and AlleleFrequenciesParents
    ''' records the frequencies actually present in the parents.
    ''' </summary>
    Public Sub SimulateGenotypes_RUG(ByVal NMales As Integer, ByVal NFemales As Integer, ByVal NOffspring As Integer, ByVal Nl As Integer, ByVal Na As Integer)
        Dim AllelesFather(NMales - 1, Nl - 1, 1), locus As Integer
        Dim AllelesMother(NFemales - 1, Nl - 1, 1) As Integer
        Dim BrokenStick() As Double
        Dim i As Integer
        ' This local NInds hides the class property inside this sub. It equals NOffspring and is
        ' copied to mNInds at the end.
        Dim NInds As Integer
        Dim c As Integer
        Dim FamilySize As Integer
        Dim Allele1, Allele2 As Integer
        Dim MotherNo(), FatherNos() As Integer
        Dim LocusNo As Integer
        ReDim MotherNo(0 To NFemales - 1)
        ReDim FatherNos(NMales - 1)
        Dim NFathers(NMales - 1) As Integer
        Dim NMothers(NFemales - 1) As Integer

        ClearData()
        ReDim mRelatednessParametric(NOffspring - 1, NOffspring - 1)
        NInds = NOffspring
        ReDim Genotypes(NInds - 1, Nl - 1, 1)
        ReDim SampleIDs(NInds - 1)
        ' The parent arrays are resized to one entry per offspring because they are indexed by
        ' offspring number below.
        ReDim MotherNo(NOffspring - 1)
        ReDim FatherNos(NOffspring - 1)

        Dim IndNo, FemaleNo, MaleNo As Integer
        'assign mothers and fathers to each individual
        For c = 0 To NOffspring - 1
            FemaleNo = RandomInteger(0, NFemales - 1)
            MaleNo = RandomInteger(0, NMales - 1)

            ' NFathers and NMothers count offspring per parent, so each of them sums to
            ' NOffspring.
            NFathers(MaleNo) = NFathers(MaleNo) + 1
            NMothers(FemaleNo) = NMothers(FemaleNo) + 1

            MotherNo(c) = FemaleNo
            FatherNos(c) = MaleNo
            ' IDs name the parents, for example F3.M0 for mother 3 and father 0, padded to at
            ' least 7 characters.
            SampleIDs(c) = "F" & FemaleNo & ".M" & MaleNo
            SampleIDs(c) = SampleIDs(c).PadRight(7)
        Next c

        Dim x, y As Integer
        For x = 0 To NOffspring - 1
            For y = 0 To NOffspring - 1
                If x = y Then
                    'same individual
                    mRelatednessParametric(x, y) = 1
                    GoTo skip
                End If

                ' Each pair is visited in both orders, so the matrix comes out symmetric.
                If MotherNo(x) = MotherNo(y) Then
                    mRelatednessParametric(x, y) = mRelatednessParametric(x, y) + 1 / 4
                End If

                If FatherNos(x) = FatherNos(y) Then
                    mRelatednessParametric(x, y) = mRelatednessParametric(x, y) + 1 / 4
                End If
skip:
            Next y
        Next x

        'calculate mean and variance in family sizes
        Dim Mean, Variance As Double

        ' Mean and variance are taken over all parents of both sexes together, with the variance
        ' computed as the mean of squares minus the squared mean. For males with 3 and 1 offspring
        ' and females with 2 and 2: mean 8/4 = 2, mean of squares 18/4 = 4.5, variance 4.5 - 4 =
        ' 0.5.
        For MaleNo = 0 To NMales - 1
            FamilySize = NFathers(MaleNo)
            Mean = Mean + FamilySize
            Variance = Variance + FamilySize ^ 2
        Next MaleNo
        For FemaleNo = 0 To NFemales - 1
            FamilySize = NMothers(FemaleNo)
            Mean = Mean + FamilySize
            Variance = Variance + FamilySize ^ 2
        Next FemaleNo
        Mean = Mean / (NMales + NFemales)
        Variance = Variance / (NMales + NFemales)
        Variance = Variance - Mean ^ 2

        'create allele frequencies

        ReDim AlleleFrequenciesParametric(Nl - 1, Na - 1)
        ' Parent frequencies start as allele tallies. After the offspring are made they are
        ' divided by the 2*(NMales+NFemales) parental copies.
        ReDim AlleleFrequenciesParents(Nl - 1, Na - 1)
        Dim ai As Integer
        For LocusNo = 0 To Nl - 1 'Locus
            BrokenStick = BrokenStickNumbers(Na)
            For i = 0 To Na - 1
                AlleleFrequenciesParametric(LocusNo, i) = BrokenStick(i)
            Next i

            'create genotypes for the founders (mothers and fathers)
            For MaleNo = 0 To NMales - 1
                ' Every parent gets a genotype at every locus, including parents no offspring
                ' chose, and all of them count toward AlleleFrequenciesParents.
                Allele1 = RandomNumberDistribution(BrokenStick)
                Allele2 = RandomNumberDistribution(BrokenStick)

                AllelesFather(MaleNo, LocusNo, 0) = Allele1
                AllelesFather(MaleNo, LocusNo, 1) = Allele2

                AlleleFrequenciesParents(LocusNo, Allele1) = AlleleFrequenciesParents(LocusNo, Allele1) + 1
                AlleleFrequenciesParents(LocusNo, Allele2) = AlleleFrequenciesParents(LocusNo, Allele2) + 1
            Next MaleNo

            For FemaleNo = 0 To NFemales - 1
                Allele1 = RandomNumberDistribution(BrokenStick)
                Allele2 = RandomNumberDistribution(BrokenStick)

                AllelesMother(FemaleNo, LocusNo, 0) = Allele1
                AllelesMother(FemaleNo, LocusNo, 1) = Allele2

                AlleleFrequenciesParents(LocusNo, Allele1) = AlleleFrequenciesParents(LocusNo, Allele1) + 1
                AlleleFrequenciesParents(LocusNo, Allele2) = AlleleFrequenciesParents(LocusNo, Allele2) + 1
            Next FemaleNo

            'now create progeny
            For IndNo = 0 To NOffspring - 1
                MaleNo = FatherNos(IndNo)
                FemaleNo = MotherNo(IndNo)

                ' Copy 0 of each offspring comes from the mother and copy 1 from the father.
                If RandomDouble() < 0.5 Then
                    Allele1 = AllelesMother(FemaleNo, LocusNo, 0)
                Else
                    Allele1 = AllelesMother(FemaleNo, LocusNo, 1)
                End If

                If RandomDouble() < 0.5 Then
                    Allele2 = AllelesFather(MaleNo, LocusNo, 0)
                Else
                    Allele2 = AllelesFather(MaleNo, LocusNo, 1)
                End If

                Genotypes(IndNo, LocusNo, 0) = Allele1
                Genotypes(IndNo, LocusNo, 1) = Allele2
            Next IndNo

            'change allele frequencies of parents from a summation to a frequency
            For ai = 0 To Na - 1
                ' With 3 males and 2 females there are 10 parental copies, so an allele tallied 4
                ' times becomes 0.4.
                AlleleFrequenciesParents(LocusNo, ai) = AlleleFrequenciesParents(LocusNo, ai) / (2 * NMales + 2 * NFemales)
            Next ai
        Next LocusNo

        ReDim NAlleles(Nl - 1)
        For locus = 0 To Nl - 1
            NAlleles(locus) = Na
        Next locus

        mNLoci = Nl
        Me.MaxNAlleles = Na
        mNInds = NInds
    End Sub


    ''' <summary>
    ''' Simulates NOffspring individuals grouped into families whose sizes come from
    ''' RandomNumberPoisson(4). Each family has its own pair of parents, so no parent has offspring
    ''' with more than one partner. Families are created until the offspring rows are filled.
    ''' Parents are then drawn per locus from broken-stick frequencies, and each offspring inherits
    ''' one random copy from each of its family's parents.
    ''' </summary>
    Public Sub SimulateGenotypes_MonogamousPoissonFamilies(ByVal NOffspring As Integer, ByVal Nl As Integer, ByVal Na As Integer)
        Dim F As Integer = 0
        Dim sib As Integer = 0
        Dim FamNosForEachOffspring(NOffspring - 1) As Integer
        Dim AllelesFather(,,) As Integer 'alleles for the fathers
        Dim AllelesMother(,,) As Integer 'alleles for the mother
        Dim BrokenStick() As Double
        Dim NInds As Integer
        Dim FamNo As Integer
        Dim Allele1, Allele2, Allele3, Allele4 As Integer
        Dim locus, NOffspringPerFamily As Integer
        Dim i, x, y, IndNo, ai, FatherNum, MotherNum As Integer
        ' FamilyOfMother receives the same family index as FamNosForEachOffspring; the two are
        ' read as the father's and the mother's index below.
        Dim FamilyOfMother(NOffspring - 1) As Integer

        ClearData()
        NInds = NOffspring
        ReDim Genotypes(NInds - 1, Nl - 1, 1)
        ReDim SampleIDs(NInds - 1)

        'generate families from a poisson distribution
        Do
            ' F counts the families started, including ones whose Poisson size is 0. Those
            ' families still get parents and still count in the 4*F divisor.
            F = F + 1
            NOffspringPerFamily = RandomNumberPoisson(4)

            For i = 0 To NOffspringPerFamily - 1
                sib = sib + 1
                ' The loop ends only through this jump, when a family would go past the last
                ' offspring. That family is cut short, but F still includes it.
                If sib > NOffspring Then
                    GoTo skip
                End If

                FamNosForEachOffspring(sib - 1) = F - 1
                FamilyOfMother(sib - 1) = F - 1
                ' IDs run Family1.Sib 1, Family1.Sib 2 and so on, with family numbers starting at
                ' 1 and sib numbers restarting at 1 in each family.
                SampleIDs(sib - 1) = "Family" & F & ".Sib " & i + 1
            Next i
        Loop

skip:
        ReDim mRelatednessParametric(NOffspring - 1, NOffspring - 1)
        For x = 0 To NOffspring - 1
            For y = 0 To NOffspring - 1
                If x = y Then
                    'same individual
                    mRelatednessParametric(x, y) = 1
                    GoTo skip2
                End If

                ' Both arrays hold the family number, so members of one family get 0.25 + 0.25 =
                ' 0.5 and members of different families get 0.
                If FamNosForEachOffspring(x) = FamNosForEachOffspring(y) Then
                    mRelatednessParametric(x, y) = mRelatednessParametric(x, y) + 1 / 4
                End If

                If FamilyOfMother(x) = FamilyOfMother(y) Then
                    mRelatednessParametric(x, y) = mRelatednessParametric(x, y) + 1 / 4
                End If
skip2:
            Next y
        Next x

        ReDim AlleleFrequenciesParametric(Nl - 1, Na - 1)
        ReDim AlleleFrequenciesParents(Nl - 1, Na - 1)
        ' One father and one mother per family, sized by the final F.
        ReDim AllelesFather(0 To F - 1, Nl - 1, 1)
        ReDim AllelesMother(0 To F - 1, Nl - 1, 1)

        For locus = 0 To Nl - 1
            BrokenStick = BrokenStickNumbers(Na)
            For i = 0 To Na - 1
                AlleleFrequenciesParametric(locus, i) = BrokenStick(i)
            Next i

            For FamNo = 0 To F - 1
                'get alleles for fathers
                Allele1 = RandomNumberDistribution(BrokenStick)
                Allele2 = RandomNumberDistribution(BrokenStick)

                'get alleles for mothers
                Allele3 = RandomNumberDistribution(BrokenStick)
                Allele4 = RandomNumberDistribution(BrokenStick)

                AllelesFather(FamNo, locus, 0) = Allele1
                AllelesFather(FamNo, locus, 1) = Allele2

                AlleleFrequenciesParents(locus, Allele1) = AlleleFrequenciesParents(locus, Allele1) + 1
                AlleleFrequenciesParents(locus, Allele2) = AlleleFrequenciesParents(locus, Allele2) + 1

                AllelesMother(FamNo, locus, 0) = Allele3
                AllelesMother(FamNo, locus, 1) = Allele4

                AlleleFrequenciesParents(locus, Allele3) = AlleleFrequenciesParents(locus, Allele3) + 1
                AlleleFrequenciesParents(locus, Allele4) = AlleleFrequenciesParents(locus, Allele4) + 1
            Next FamNo


            'now create progeny
            For IndNo = 0 To NOffspring - 1
                ' Both indices are the offspring's family number, so the two parents are that
                ' family's pair.
                FatherNum = FamilyOfMother(IndNo)
                MotherNum = FamNosForEachOffspring(IndNo)

                If RandomDouble() < 0.5 Then
                    Allele1 = AllelesMother(MotherNum, locus, 0)
                Else
                    Allele1 = AllelesMother(MotherNum, locus, 1)
                End If

                If RandomDouble() < 0.5 Then
                    Allele2 = AllelesFather(FatherNum, locus, 0)
                Else
                    Allele2 = AllelesFather(FatherNum, locus, 1)
                End If

                Genotypes(IndNo, locus, 0) = Allele1
                Genotypes(IndNo, locus, 1) = Allele2
            Next IndNo

            For ai = 0 To Na - 1
                ' Each family contributes four parental copies, so with F = 5 an allele tallied 6
                ' times becomes 6/20 = 0.3.
                AlleleFrequenciesParents(locus, ai) = AlleleFrequenciesParents(locus, ai) / (4 * F)
            Next ai
        Next locus

        ' As in the other simulations, NAlleles is set to Na at every locus.
        ReDim NAlleles(Nl - 1)
        For locus = 0 To Nl - 1
            NAlleles(locus) = Na
        Next locus
        mNLoci = Nl
        Me.MaxNAlleles = Na
        mNInds = NInds
    End Sub

    ''' <summary>
    ''' Creates a separate array of the same shape and copies each element, so changes to the copy
    ''' leave the stored genotypes untouched. Genotypes1 is only another reference to the stored
    ''' array.
    ''' </summary>
    Public Function GenotypesCopy() As Integer(,,) 'copy the genotypes, e.g., for bootstrapping
        Dim ind, locus As Integer
        Dim Genotypes1(,,) As Integer = Genotypes
        Dim Genotypes2(,,) As Integer
        ReDim Genotypes2(NInds - 1, NLoci - 1, 1)
        For ind = 0 To NInds - 1
            For locus = 0 To NLoci - 1
                Genotypes2(ind, locus, 0) = Genotypes1(ind, locus, 0)
                Genotypes2(ind, locus, 1) = Genotypes1(ind, locus, 1)
            Next locus
        Next ind
        Return Genotypes2

    End Function

    ''' <summary>
    ''' Reading AlleleFrequencies computes the frequencies if they are not cached. The copy has
    ''' MaxNAlleles columns, and columns past NAlleles(locus) stay 0.
    ''' </summary>
    Public Function AlleleFrequenciesCopy() As Double(,) 'copy the allele frequencies, e.g., for bootstrapping
        Dim locus, a As Integer
        Dim af(,), af2(,) As Double

        af = Me.AlleleFrequencies
        ReDim af2(NLoci - 1, MaxNAlleles - 1)
        For locus = 0 To NLoci - 1
            For a = 0 To NAlleles(locus) - 1
                af2(locus, a) = af(locus, a)
            Next a
        Next locus

        Return af2
    End Function

    ''' <summary>
    ''' Renumbers each locus's allele codes in order of first appearance, scanning individuals in
    ''' order and copy 0 before copy 1. It records the original codes in AlleleIDs so output still
    ''' shows them, and keeps missing -1 values. The IDs table holds at most 200 distinct codes per
    ''' locus.
    ''' </summary>
    Public Sub ConvertGenotypesToAlleleNumbers() 'converts the genotypes to start at allele 0 as the first allele for each locus
        'e.g. 2/4 becomes 0/1; 4/6 becomes 0/1
        Dim found As Boolean 'flag to notify whether an allele was observed before or not
        Dim c, d, l, l2 As Integer
        ' This local hides the MaxNAlleles property and tracks the largest number of distinct
        ' codes found at any locus.
        Dim MaxNAlleles As Integer
        Dim IDs(,), NAllelesTemp(), indno, locus As Integer
        Dim NumLoci, NumInds As Integer
        Dim Genotypes2(,,) As Integer
        ReDim IDs(NLoci - 1, 199)
        ReDim NAllelesTemp(NLoci - 1)

        NumLoci = Me.NLoci
        NumInds = Me.NInds

        ' Genotypes2 refers to the same array as Genotypes, so codes are rewritten in place. Each
        ' cell is read before it is rewritten, so the lookups compare original codes with the
        ' original codes stored in IDs.
        Genotypes2 = Genotypes
        For locus = 0 To NumLoci - 1
            For indno = 0 To NumInds - 1
                c = Genotypes2(indno, locus, 0)
                If c = -1 Then
                    Genotypes2(indno, locus, 0) = -1
                Else
                    found = False
                    ' When the code is found, GoTo leaves the loop with l already at its index.
                    ' Otherwise the code is appended and l is set to the new last index.
                    For l = 0 To NAllelesTemp(locus) - 1
                        If IDs(locus, l) = c Then
                            found = True
                            GoTo skiplabel1
                        End If
                    Next l
skiplabel1:
                    If found = False Then
                        NAllelesTemp(locus) = NAllelesTemp(locus) + 1
                        IDs(locus, NAllelesTemp(locus) - 1) = c
                        l = NAllelesTemp(locus) - 1
                        If NAllelesTemp(locus) > MaxNAlleles Then
                            MaxNAlleles = NAllelesTemp(locus)
                        End If
                    End If
                    Genotypes2(indno, locus, 0) = l
                End If

                ' The second copy repeats the same lookup with l2, so 4/4 maps to 0/0, and a code
                ' new in copy 1 is appended after copy 0's.
                d = Genotypes2(indno, locus, 1)
                If d = -1 Then
                    Genotypes2(indno, locus, 1) = -1
                Else
                    found = False
                    For l2 = 0 To NAllelesTemp(locus) - 1
                        If IDs(locus, l2) = d Then
                            found = True
                            GoTo skiplabel2
                        End If
                    Next l2
skiplabel2:
                    If found = False Then
                        NAllelesTemp(locus) = NAllelesTemp(locus) + 1
                        IDs(locus, NAllelesTemp(locus) - 1) = d
                        l2 = NAllelesTemp(locus) - 1
                        If NAllelesTemp(locus) > MaxNAlleles Then
                            MaxNAlleles = NAllelesTemp(locus)
                        End If
                    End If
                    Genotypes2(indno, locus, 1) = l2
                End If

            Next indno
        Next locus

        'REDIM THE IDS() ARRAY TO ITS FINAL SIZE
        ReDim Preserve IDs(NumLoci - 1, MaxNAlleles - 1)
        'ADD THE RESULTS TO THE VARIABLES FOR THIS MODULE
        Me.MaxNAlleles = MaxNAlleles
        ' The renumbered array, the distinct-code counts and the table of original codes replace
        ' the stored values together, so index a at a locus maps back to AlleleIDs(locus, a).
        Genotypes = Genotypes2
        NAlleles = NAllelesTemp
        mAlleleIDs = IDs
    End Sub

    ''' <summary>
    ''' Reads a GENEPOP file through CGENEPOPGenotypes and keeps only population 0, showing a
    ''' warning box when the population count is not 1. Current data are cleared only after the read
    ''' succeeds, so a failed read returns False and leaves them as they were.
    ''' </summary>
    Public Function ReadGENEPOPFile(Optional ByVal strPath As String = "") As Boolean
        Dim i As Integer
        Dim ind As Integer
        Dim locus As Integer
        Dim GENEPOP As New CGENEPOPGenotypes
        If GENEPOP.ReadGENEPOPFile(strPath) = False Then Return False

        If GENEPOP.NPops <> 1 Then
            Call MessageBox.Show("This data set appears to have more than one population in it. Only the first population will be read.", "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If

        ClearData()
        mNInds = GENEPOP.NIndsPerPop(0)
        mNLoci = GENEPOP.NLoci
        ReDim SampleIDs(mNInds - 1)
        For ind = 0 To mNInds - 1
            SampleIDs(ind) = GENEPOP.IndIDs(0, ind)
        Next ind


        'REDIM THE VARIABLES EQUAL TO THE NUMBER OF LOCI
        ReDim mSampleSizes(GENEPOP.NLoci - 1)
        For i = 0 To GENEPOP.NLoci - 1
            ' Sample sizes are copied from the reader rather than computed, so SampleSizes does
            ' not trigger CalculateCountsFrequenciesSampleSizes until the cache is cleared.
            mSampleSizes(i) = GENEPOP.SampleSizes(0, i)
        Next i

        ReDim Genotypes(mNInds - 1, mNLoci - 1, 1)

        For ind = 0 To mNInds - 1
            For locus = 0 To mNLoci - 1
                ' The reader's genotype array carries a leading population index, and only the
                ' population 0 slice is copied.
                Genotypes(ind, locus, 0) = GENEPOP.Genotypes(0, ind, locus, 0)
                Genotypes(ind, locus, 1) = GENEPOP.Genotypes(0, ind, locus, 1)
            Next locus
        Next ind

        ' Allele counts, allele IDs and locus IDs are taken as the reader holds them, without a
        ' population index.
        With Me
            .ID = GENEPOP.ID
            .mLocusIDs = GENEPOP.LocusIDs
            .NAlleles = GENEPOP.NAlleles
            .MaxNAlleles = GENEPOP.MaxNAlleles
            .AlleleIDs = GENEPOP.AlleleIDs
        End With

        Return True

    End Function


    ''' <summary>
    ''' Loads population PopToRead from a CGENEPOPGenotypes that has already been filled; nothing is
    ''' read from disk here, and the result is always True. ClearData runs first, so only the header
    ''' values set in the With block carry over.
    ''' </summary>
    Public Function ReadDataFromGENEPOPFile_SinglePopulation(ByRef GENEPOP As CGENEPOPGenotypes, ByVal PopToRead As Integer, Optional ByVal strPath As String = "") As Boolean
        Dim i As Integer
        Dim ind, locus As Integer

        ClearData()
        With Me
            ' PopToRead must be a valid population index of the reader.
            .mNInds = GENEPOP.NIndsPerPop(PopToRead)
            .mNLoci = GENEPOP.NLoci
            .ID = GENEPOP.ID
            .mLocusIDs = GENEPOP.LocusIDs
            .NAlleles = GENEPOP.NAlleles
            .MaxNAlleles = GENEPOP.MaxNAlleles
            .AlleleIDs = GENEPOP.AlleleIDs
        End With

        ReDim SampleIDs(mNInds - 1)
        For ind = 0 To mNInds - 1
            SampleIDs(ind) = GENEPOP.IndIDs(PopToRead, ind)
        Next ind


        'REDIM THE VARIABLES EQUAL TO THE NUMBER OF LOCI
        ReDim mSampleSizes(GENEPOP.NLoci - 1)
        For i = 0 To GENEPOP.NLoci - 1
            mSampleSizes(i) = GENEPOP.SampleSizes(PopToRead, i)
        Next i

        ReDim Genotypes(mNInds - 1, mNLoci - 1, 1)

        For ind = 0 To mNInds - 1
            For locus = 0 To mNLoci - 1
                Genotypes(ind, locus, 0) = GENEPOP.Genotypes(PopToRead, ind, locus, 0)
                Genotypes(ind, locus, 1) = GENEPOP.Genotypes(PopToRead, ind, locus, 1)
            Next locus
        Next ind

        Return True
    End Function

    ''' <summary>
    ''' Simulate genotypes using a random allele frequency distribution
    ''' </summary>
    Public Sub SimulateGenotypesFromBrokenStickFrequencies(ByVal NumberOfInds As Integer, ByVal NumberOfLoci As Integer, ByVal NumberOfAllelesPerLocus As Integer, Optional ByVal blnRemoveAllelesNotSampled As Boolean = True)
        Dim IndNo, LocusNo As Integer
        Dim LocusIDs(NumberOfLoci - 1) As String
        ' These locals hide the SampleIDs and Genotypes members. They are filled first and
        ' assigned to the object in one step at the end.
        Dim SampleIDs(NumberOfInds - 1) As String
        Dim Genotypes(NumberOfInds - 1, NumberOfLoci - 1, 1) As Integer
        Dim Allele1, Allele2 As Integer
        Dim brokenstick() As Double

        ' ClearData must come before the values are stored, since it sets Genotypes, SampleIDs and
        ' the locus IDs to Nothing.
        ClearData()

        'save sample and locus IDs
        For IndNo = 0 To NumberOfInds - 1
            SampleIDs(IndNo) = "Sample-" & IndNo + 1
        Next IndNo
        For LocusNo = 0 To NumberOfLoci - 1
            LocusIDs(LocusNo) = "Locus-" & LocusNo + 1
        Next LocusNo

        'generate genotypes
        For LocusNo = 0 To NumberOfLoci - 1
            ' Each locus gets its own random frequency set; unlike the other simulations, it is
            ' not kept in AlleleFrequenciesParametric.
            brokenstick = BrokenStickNumbers(NumberOfAllelesPerLocus)

            For IndNo = 0 To NumberOfInds - 1
                Allele1 = RandomNumberDistribution(brokenstick)
                Allele2 = RandomNumberDistribution(brokenstick)
                ' Each genotype is stored with the smaller allele index in copy 0.
                If Allele1 > Allele2 Then
                    SwapIntegers(Allele1, Allele2)
                End If
                Genotypes(IndNo, LocusNo, 0) = Allele1
                Genotypes(IndNo, LocusNo, 1) = Allele2
            Next IndNo
            brokenstick = Nothing
        Next LocusNo

        'store the data
        With Me
            .mNLoci = NumberOfLoci
            .mLocusIDs = LocusIDs
            .mNInds = NumberOfInds
            .SampleIDs = SampleIDs
            .Genotypes = Genotypes
        End With

        ' Renumbering drops alleles no individual drew. With 5 alleles requested and only indices
        ' 0, 2 and 3 drawn at a locus, they become 0, 1 and 2, NAlleles is 3 and AlleleIDs holds
        ' 0, 2 and 3. Otherwise every locus keeps the requested count, and MaxNAlleles is later
        ' derived from it.
        If blnRemoveAllelesNotSampled = True Then
            ConvertGenotypesToAlleleNumbers()
        Else
            ReDim mNAlleles(NumberOfLoci - 1)
            For LocusNo = 0 To NumberOfLoci - 1
                mNAlleles(LocusNo) = NumberOfAllelesPerLocus
            Next LocusNo
        End If

    End Sub

    ''' <summary>
    ''' Returns a string to write a file in GENEPOP format (clipboard/text file)
    ''' </summary>
    ''' <returns>String</returns>
    Public Function GENEPOPFileToString() As String
        Dim strFileData As String
        Dim indno, locus As Integer
        ' GENEPOP output: a title line, one locus ID per line, POP, then one line per individual
        ' with its ID, a comma, and each locus as two two-digit codes.
        If ID = "" Then
            strFileData = "Genepop file" & vbNewLine
        Else
            strFileData = ID & vbNewLine
        End If

        'add locus IDs
        If LocusIDs Is Nothing Then ReDim mLocusIDs(NLoci - 1)
        For locus = 0 To NLoci - 1
            ' Blank locus IDs print as Locus- followed by the 0-based locus index.
            If LocusIDs(locus) = "" Then
                strFileData = strFileData & "Locus-" & locus & vbNewLine
            Else
                strFileData = strFileData & LocusIDs(locus) & vbNewLine
            End If
        Next locus

        strFileData = strFileData & "POP" & vbNewLine
        For indno = 0 To NInds - 1
            If SampleIDs(indno) = "" Then
                strFileData = strFileData & "Ind-" & indno
            Else
                strFileData = strFileData & SampleIDs(indno)
            End If
            strFileData = strFileData & ", "
            For locus = 0 To NLoci - 1
                ' Codes are the allele index + 1, not AlleleIDs, so index 0 prints 01 and a
                ' missing -1 prints 00. An index of 99 or more gives three digits.
                strFileData = strFileData & Format(Genotypes(indno, locus, 0) + 1, "00")
                strFileData = strFileData & Format(Genotypes(indno, locus, 1) + 1, "00")
                If locus < NLoci - 1 Then
                    strFileData = strFileData & " "
                End If

            Next locus
            ' No newline follows the last individual.
            If indno < NInds - 1 Then
                strFileData = strFileData & vbNewLine
            End If
        Next indno

        Return strFileData

    End Function

    Public Property Genotypes() As Integer(,,)
        Set(ByVal Value As Integer(,,))
            ' Setting genotypes does not reset cached counts, frequencies, sample sizes or NInds;
            ' those stay until ClearData or ClearGenotypes resets them.
            mGenotypes = Value
        End Set
        Get
            Return mGenotypes
        End Get
    End Property

    Public Overridable ReadOnly Property AlleleFrequencies() As Double(,)
        Get
            ' Computed on first read; the array is indexed (locus, allele index) and has
            ' MaxNAlleles columns at every locus.
            If mAlleleFrequencies Is Nothing Then CalculateCountsFrequenciesSampleSizes()
            Return mAlleleFrequencies
        End Get
    End Property

    Public ReadOnly Property AlleleCounts() As Integer(,)
        Get
            If mAlleleCounts Is Nothing Then CalculateCountsFrequenciesSampleSizes()
            Return mAlleleCounts
        End Get
    End Property


    ''' <summary>
    ''' For each individual, the fraction of all loci whose two stored copies differ; heterozygosity
    ''' at 3 of 4 loci gives 0.75. It reads mGenotypes directly.
    ''' </summary>
    Public Function Hobs_Inds() As Single()
        'ho as count of heterozygotes, averaged over loci
        Dim a, b As Integer
        Dim HobsByInd(NInds - 1) As Single
        Dim Count As Integer
        For a = 0 To NInds - 1
            Count = 0
            For b = 0 To NLoci - 1

                If Not mGenotypes(a, b, 0) = mGenotypes(a, b, 1) Then
                    Count = Count + 1
                End If
            Next b
            HobsByInd(a) = Count / NLoci
        Next a
        Return HobsByInd
    End Function

    Public Function Hobs() As Double()
        'ho as count of heterozygotes, averaged over loci
        Dim a As Integer
        Dim b As Integer
        Dim HobsByLocus(NLoci - 1) As Double
        Dim Allele1, Allele2 As Integer
        ' This local NInds hides the property, which is why the loop bound uses Me.NInds.
        Dim Count, NInds As Integer

        ' Per locus, the share of individuals typed at both copies that are heterozygous: 6
        ' heterozygotes among 10 typed individuals give 0.6. A locus with no typed individual
        ' stays 0.
        For a = 0 To NLoci - 1
            NInds = 0
            Count = 0
            For b = 0 To Me.NInds - 1
                Allele1 = Genotypes(b, a, 0)
                Allele2 = Genotypes(b, a, 1)
                If Allele1 <> -1 And Allele2 <> -1 Then
                    NInds = NInds + 1
                    If Allele1 <> Allele2 Then
                        Count = Count + 1
                    End If
                End If
            Next b
            If NInds > 0 Then
                HobsByLocus(a) = Count / NInds
            End If
        Next a
        Return HobsByLocus
    End Function

    ''' <summary>
    ''' Per locus, 1 minus the sum of squared allele frequencies, scaled by n/(n-1), where n comes
    ''' from SampleSizes and CalculateCountsFrequenciesSampleSizes counts it in allele copies. Two
    ''' alleles at 0.5 with n = 20 give 0.5 * 20/19 ≈ 0.526.
    ''' </summary>
    Public Function Hexp() As Double()
        Dim a As Integer
        Dim b As Integer
        Dim HexpByLocus(NLoci - 1) As Double
        For a = 0 To NLoci - 1
            HexpByLocus(a) = 1
            For b = 0 To mNAlleles(a) - 1
                HexpByLocus(a) = HexpByLocus(a) - (AlleleFrequencies(a, b)) ^ 2
            Next b
            HexpByLocus(a) = HexpByLocus(a) * (SampleSizes(a) / (SampleSizes(a) - 1))
        Next a
        Return HexpByLocus
    End Function

    Public Function HexpToString() As String
        Dim str As String
        Dim HexpByLocus() As Double
        Dim c As Integer

        HexpByLocus = Hexp()

        For c = 0 To NLoci - 1
            ' Each line pairs the padded locus ID with Hexp to two decimals, with no newline after
            ' the last locus.
            str = str & LocusIDsPadded(c) & vbTab & Format(HexpByLocus(c), "0.00")
            If c < NLoci - 1 Then str = str & vbNewLine
        Next c

        Return str
    End Function

    Public Function AvgHexp() As Double
        Dim HexpByLocus As Double() = Hexp()
        Dim Avg As Double

        ' Unweighted mean over loci, so every locus counts equally regardless of its sample size.
        For c As Integer = 0 To NLoci - 1
            Avg = Avg + HexpByLocus(c)
        Next c

        Return Avg / NLoci
    End Function

    Public Function AvgHobs() As Double
        Dim Hobs As Double() = Me.Hobs()
        Dim Avg As Double

        ' Loci with no typed individuals enter the mean as 0.
        For c As Integer = 0 To NLoci - 1
            Avg = Avg + Hobs(c)
        Next c

        Return Avg / NLoci
    End Function

    ''' <summary>
    ''' Fills counts, frequencies and sample sizes together, so requesting any one of the three
    ''' computes all three. Allele indices must be below MaxNAlleles, or the count arrays are
    ''' indexed out of range.
    ''' </summary>
    Public Sub CalculateCountsFrequenciesSampleSizes()
        Dim Allele1, Allele2 As Integer
        Dim i As Integer
        Dim locus, ind As Integer
        ReDim mAlleleCounts(NLoci - 1, MaxNAlleles - 1)
        ReDim mAlleleFrequencies(NLoci - 1, MaxNAlleles - 1)
        ReDim mSampleSizes(NLoci - 1)

        Dim frequency, SumFreq As Double
        For locus = 0 To NLoci - 1
            mSampleSizes(locus) = 0
            SumFreq = 0

            'calculate allele counts
            For ind = 0 To NInds - 1
                Allele1 = Genotypes(ind, locus, 0)
                Allele2 = Genotypes(ind, locus, 1)
                'Count the alleles
                If Allele1 <> -1 Then
                    mAlleleCounts(locus, Allele1) = mAlleleCounts(locus, Allele1) + 1
                    ' Sample size grows per allele copy, so an individual missing one copy adds 1
                    ' and one missing both adds 0.
                    mSampleSizes(locus) = mSampleSizes(locus) + 1
                End If
                If Allele2 <> -1 Then
                    mAlleleCounts(locus, Allele2) = mAlleleCounts(locus, Allele2) + 1
                    mSampleSizes(locus) = mSampleSizes(locus) + 1
                End If
            Next ind

            'calculate allele frequencies
            For i = 0 To NAlleles(locus) - 1
                ' SampleSizes is already filled here, so this read does not start a second
                ' calculation. A locus with no typed copies gives 0/0, which is NaN in Double
                ' division.
                frequency = mAlleleCounts(locus, i) / SampleSizes(locus)
                mAlleleFrequencies(locus, i) = frequency
                SumFreq = SumFreq + frequency
            Next i

            'error checking
            If SumFreq < 0.9999 Or SumFreq > 1.00001 Then
                Err.Raise(9999, , "Object: AlleleCountsInPops" & vbNewLine & "Problem: Allele frequencies don't sum to 1.0.")
            End If
        Next locus
    End Sub

    Public Function HWProbability(ByVal locus As Integer, ByVal allele1 As Integer, ByVal allele2 As Integer) As Double
        ' Hardy-Weinberg expected frequency: p^2 for a homozygote and 2pq otherwise. With p = 0.3
        ' and q = 0.2 this gives 0.09 for p/p and 0.12 for p/q.
        If allele1 = allele2 Then
            Return (AlleleFrequencies(locus, allele1)) ^ 2
        Else
            Return 2 * (AlleleFrequencies(locus, allele1)) * (AlleleFrequencies(locus, allele2))
        End If
    End Function


    ''' <summary>
    ''' Writes one line per individual: the sample ID, a tab, then each locus as first/second
    ''' separated by tabs, using AlleleIDs rather than indices.
    ''' </summary>
    Public Function GenotypesToString() As String
        Dim str As String
        Dim indno, locus As Integer
        Dim Allele1, Allele2 As Integer
        Dim OneStr, TwoStr, TotalStr As String

        ' Error 9999 is raised when no genotypes are loaded.
        If Genotypes Is Nothing Then Err.Raise(9999)

        For indno = 0 To NInds - 1
            TotalStr = SampleIDs(indno) & vbTab
            For locus = 0 To NLoci - 1
                Allele1 = Genotypes(indno, locus, 0)
                Allele2 = Genotypes(indno, locus, 1)
                If Allele1 = -1 Then
                    OneStr = "???"
                Else
                    ' The first allele is right-aligned and the second left-aligned in three
                    ' characters, so the slashes line up for IDs of up to three digits; missing
                    ' copies show as ???.
                    OneStr = CStr(AlleleIDs(locus, Allele1)).PadLeft(3)
                End If
                If Allele2 = -1 Then
                    TwoStr = "???"
                Else
                    TwoStr = CStr(AlleleIDs(locus, Allele2)).PadRight(3)
                End If
                TotalStr = TotalStr & OneStr & "/" & TwoStr
                If locus < NLoci - 1 Then
                    TotalStr = TotalStr & vbTab
                End If
            Next locus
            str = str & TotalStr
            If indno < NInds - 1 Then
                str = str & vbNewLine
            End If
        Next indno
        Return str

    End Function

    Public ReadOnly Property SampleSizes() As Integer()
        Get
            ' Computed together with counts and frequencies when not cached; the GENEPOP readers
            ' fill it directly instead.
            If mSampleSizes Is Nothing Then CalculateCountsFrequenciesSampleSizes()
            Return mSampleSizes
        End Get
    End Property

    Public ReadOnly Property MaxLAlleleIDs() As Integer
        Get
            ' AlleleIDs makes the default IDs first, which the base class figure reads.
            Dim IDs(,) As Integer = AlleleIDs
            Return MaxL_AlleleIDs
        End Get
    End Property

    Public Function AlleleFrequenciesToString() As String
        Dim str As New System.Text.StringBuilder
        Dim MaxL_AlleleIDs As Integer = Me.MaxLAlleleIDs
        Dim locus, a As Integer
        Dim freq As Double

        ' Writes one block per locus: the locus ID line, then one line per allele with its ID and
        ' its frequency to four decimals, a zero frequency shown as -. Blocks are separated by a
        ' blank line.
        For locus = 0 To NLoci - 1
            str.Append(LocusIDs(locus) & vbNewLine)
            For a = 0 To NAlleles(locus) - 1
                str.Append(AlleleIDs(locus, a) & vbTab)
                freq = AlleleFrequencies(locus, a)
                If freq = 0 Then
                    str.Append("-" & vbNewLine)
                End If
                If freq > 0 Then
                    str.Append(Format(freq, "0.0000") & vbNewLine)
                End If
            Next a
            If locus < NLoci - 1 Then
                str.AppendLine()
            End If
        Next locus

        Return str.ToString

    End Function

    Public Function SampleSizesToString() As String
        Dim str As String
        Dim locus As Integer
        ' Writes the padded locus ID, a tab and that locus's sample size in allele copies, one
        ' locus per line.
        For locus = 0 To NLoci - 1
            str = str & LocusIDsPadded(locus) & vbTab & SampleSizes(locus)
            If locus < NLoci - 1 Then
                str = str & vbNewLine
            End If
        Next locus
        Return str
    End Function

    ''' <summary>
    ''' Counts distinct non-missing codes per locus with a 1000-entry seen table, so codes must lie
    ''' in 0 to 999. Because it counts distinct values, NAlleles equals the highest code plus one
    ''' only when codes run without gaps from 0. It sets mNAlleles only and keeps any cached
    ''' mMaxNAlleles.
    ''' </summary>
    Public Sub CountAlleles()
        Dim locus, ind, Allele As Integer
        Dim HaveAllele(999) As Boolean
        ReDim mNAlleles(NLoci - 1)

        For locus = 0 To NLoci - 1 'locus
            ' The seen table is recreated for each locus so codes from one locus do not mark
            ' another.
            ReDim HaveAllele(999)
            For ind = 0 To NInds - 1 'individual
                'get an allele
                Allele = Genotypes(ind, locus, 0) 'first allele
                If Allele <> -1 AndAlso HaveAllele(Allele) = False Then 'if don't have allele yet then
                    mNAlleles(locus) = mNAlleles(locus) + 1
                    HaveAllele(Allele) = True
                End If

                Allele = Genotypes(ind, locus, 1) 'second allele
                If Allele <> -1 AndAlso HaveAllele(Allele) = False Then 'if don't have allele yet then
                    mNAlleles(locus) = mNAlleles(locus) + 1
                    HaveAllele(Allele) = True
                End If
            Next ind 'individual
        Next locus  'locus
    End Sub

    Public ReadOnly Property NInds() As Integer
        Get
            ' With Genotypes sized for 50 individuals the upper bound is 49, giving 50.
            ' Simulations and readers that store a count set it directly.
            If mNInds = 0 Then mNInds = Genotypes.GetUpperBound(0) + 1
            Return mNInds
        End Get
    End Property

    Public Property MaxNAlleles() As Integer
        Get
            ' Zero means not computed: the largest NAlleles over loci is taken, counting alleles
            ' first if needed. Setting 0 forces this on the next read.
            If mMaxNAlleles = 0 Then
                For c As Integer = 0 To NLoci - 1
                    If mNAlleles Is Nothing Then CountAlleles()
                    If mNAlleles(c) > mMaxNAlleles Then mMaxNAlleles = mNAlleles(c)
                Next c
            End If
            Return mMaxNAlleles
        End Get
        Set(ByVal value As Integer)
            mMaxNAlleles = value
        End Set
    End Property

    Public Property NAlleles() As Integer()
        Get
            ' Counted from the genotypes on first read unless a reader or simulation assigned it.
            If mNAlleles Is Nothing Then CountAlleles()
            Return mNAlleles
        End Get
        Set(ByVal value As Integer())
            mNAlleles = value
        End Set
    End Property

    Public Function LocusIDsPaddedLength() As Integer
        ' The first padded locus ID's length serves as the column width for all loci, as in the
        ' header of NAllelesToString.
        Return Len(LocusIDsPadded(0))
    End Function

    Public Function NAllelesToString() As String
        ' A header with Locus padded to the ID width, then one line per locus with its allele
        ' count.
        Dim str As String = "Locus".PadRight(LocusIDsPaddedLength) & vbTab & "NAlleles" & vbNewLine
        Dim locus As Integer

        For locus = 0 To NLoci - 1
            str = str & LocusIDsPadded(locus) & vbTab & NAlleles(locus)
            If locus < NLoci - 1 Then
                str = str & vbNewLine
            End If
        Next locus

        Return str

    End Function

    Public Property AlleleIDs() As Integer(,)
        Get
            ' Without assigned IDs, each locus gets IDs 1 to NAlleles(locus), so allele index 0
            ' displays as 1. The table has MaxNAlleles columns and is cached.
            If mAlleleIDs Is Nothing Then
                Dim IDs(NLoci - 1, MaxNAlleles - 1) As Integer
                Dim c, d As Integer
                For c = 0 To NLoci - 1
                    For d = 0 To NAlleles(c) - 1
                        IDs(c, d) = d + 1
                    Next d
                Next c
                mAlleleIDs = IDs
            End If
            Return mAlleleIDs
        End Get
        Set(value As Integer(,))
            mAlleleIDs = value
        End Set
    End Property

    ''' <summary>
    ''' Drops the genotypes and the values derived from them, but keeps mNInds, mNLoci, the sample,
    ''' locus and allele IDs, and mGenotypeCounts.
    ''' </summary>
    Public Sub ClearGenotypes()
        Genotypes = Nothing
        mNAlleles = Nothing
        mSampleSizes = Nothing
        mAlleleFrequencies = Nothing
        mAlleleCounts = Nothing
        Me.mMaxNAlleles = 0

    End Sub

    ''' <summary>
    ''' Zeroing mNInds, mNLoci and mMaxNAlleles makes the lazy properties recompute from the next
    ''' data. mGenotypeCounts and the allele and locus IDs are cleared too.
    ''' </summary>
    Public Sub ClearData()
        ' SampleIDs becomes a one-element array rather than Nothing.
        ReDim SampleIDs(0)
        Me.ID = ""
        Me.mNInds = 0
        Me.mNLoci = 0
        Me.mMaxNAlleles = 0
        mAlleleCounts = Nothing
        mAlleleFrequencies = Nothing
        Genotypes = Nothing
        mNAlleles = Nothing
        mSampleSizes = Nothing
        mGenotypeCounts = Nothing
        mAlleleIDs = Nothing
        mLocusIDs = Nothing
        mLocusIDsPadded = Nothing

    End Sub

End Class
